' Reads and writes rows of SYGID_UNITADMSECURITY. Each row ties either a user name or a group to
' an administrative unit and carries four grant flags, a default flag, a confidentiality id and a
' group id. The full-row reads join SYGID_UNITEADMINISTRATIVE to pick up the unit's description,
' and all of them go through one shared mapping function that turns reader columns 0 to 9 into a
' UniteAdministrativeSecurity. Each command runs on the inherited Session's connection and is
' bound to its transaction before it executes, so these calls join whatever transaction the caller
' holds. Only the update opens and commits a transaction of its own, and only when none is active.
' Every failure is logged and rethrown as a DALException that names the command and appends the
' original message.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Text

''' <summary>
''' Every interface member is declared Private, so callers reach this class only through
''' IUniteAdministrativeSecurityDAL, never through its own type.
''' </summary>
Public Class MssqlUniteAdministrativeSecurityDAL
    Inherits Commun.DAL.BaseDAL
    Implements IUniteAdministrativeSecurityDAL


#Region "Private fields"

    ' Constante qui définit le message d'erreur
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ' READ SQL Statements
    Private Const SQLFETCHSECURITY As String = "SELECT S.USERNAME, S.IDUNITEADMINISTRATIVE, S.GRANTREAD, S.GRANTADD, S.GRANTMODIFY, S.GRANTDELETE, S.DEFAULT_, S.IDCONFIDENTIALITY, S.IDGROUP, U.DESCRIPTION FROM SYGID_UNITADMSECURITY S INNER JOIN SYGID_UNITEADMINISTRATIVE U ON U.IDUNITEADMINISTRATIVE = S.IDUNITEADMINISTRATIVE "

#End Region

#Region "Private Properties"

    ''' <summary>
    ''' The cast requires the session's connection to be a SqlConnection. CType raises
    ''' InvalidCastException for any other connection type, so every method here fails before its
    ''' command is built.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlClient.SqlConnection
        Get
            Return CType(Me.Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' A single logger is shared by all instances. It is used only in the Catch blocks before the
    ''' exception is wrapped and rethrown.
    ''' </summary>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

#End Region

#Region "Shared methods"

    ''' <summary>
    ''' Créer une instance de la classe UniteAdministrativeSecurity à partir d'un dataReader
    ''' </summary>
    ''' <param name="objReader"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Overloads Shared Function CreateUniteAdministrativeSecurityFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As UniteAdministrativeSecurity
        ' The column indexes assume the SELECT order USERNAME, IDUNITEADMINISTRATIVE, GRANTREAD,
        ' GRANTADD, GRANTMODIFY, GRANTDELETE, DEFAULT_, IDCONFIDENTIALITY, IDGROUP, DESCRIPTION,
        ' so any query passed here must keep that list. Columns 1 to 6 are read without a DBNull
        ' check, so they must hold values in every row returned.
        Dim objUAS As New UniteAdministrativeSecurity()
        With objReader
            'Remplissage de l'objet
            If (Not .IsDBNull(0)) Then objUAS.UserName = BaseDAL.EncodeString(.GetString(0))
            objUAS.Iduniteadministrative = .GetInt64(1)
            objUAS.GrantRead = BaseDAL.EncodeString(.GetString(2))
            objUAS.GrantAdd = BaseDAL.EncodeString(.GetString(3))
            objUAS.GrantModify = BaseDAL.EncodeString(.GetString(4))
            objUAS.GrantDelete = BaseDAL.EncodeString(.GetString(5))
            objUAS.Default_ = BaseDAL.EncodeString(.GetString(6))
            ' When IDCONFIDENTIALITY or IDGROUP is NULL, the property keeps the value a new
            ' UniteAdministrativeSecurity starts with. The writers below store -1 and 0 as NULL,
            ' so those are the values the writers treat as "none".
            If (Not .IsDBNull(7)) Then objUAS.IdConfidentiality = .GetInt64(7)
            If (Not .IsDBNull(8)) Then objUAS.IdGroup = .GetInt64(8)
            If (Not .IsDBNull(9)) Then objUAS.Description = BaseDAL.EncodeString(.GetString(9))
        End With
        ' Returns a fresh instance per row, so the caller can keep it after the reader moves on.
        Return objUAS
    End Function
    ''' <summary>
    ''' Reads only column 1, the unit id. The Int64 is widened to Double to fit the
    ''' SortableBindingList(Of Double) that GetAllUniteAdmSecurityDefault fills.
    ''' </summary>
    Private Overloads Shared Function CreateIDUniteAdministrativeSecurityFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As Double
        Return objReader.GetInt64(1)
    End Function
#End Region

#Region "IDAOUser Interface Implementation"

    ''' <summary>
    ''' Retourne une instance de la classe UniteAdministrativeSecurity basé 
    ''' sur son username.
    ''' </summary>
    ''' <param name="userName">Identifiant unique de la personne</param>
    ''' <returns>Instance de la classe UniteAdministrativeSecurity</returns>
    ''' <remarks></remarks>
    Private Function GetUniteAdmSecurity(ByVal userName As String, ByVal idUniteAdministrative As Long) As UniteAdministrativeSecurity Implements IUniteAdministrativeSecurityDAL.GetUniteAdmSecurity

        ' This instance is returned unchanged when no row matches, so callers get an empty object
        ' rather than Nothing and must check its fields to know whether a row was found.
        Dim objUniteAdmSecurity As New UniteAdministrativeSecurity()

        ' This local constant shadows the class-level query of the same name. It adds a filter on
        ' both the user name and the unit, which together select one user row.
        Const SQLFETCHSECURITY As String = "SELECT S.USERNAME, S.IDUNITEADMINISTRATIVE, S.GRANTREAD, S.GRANTADD, S.GRANTMODIFY, S.GRANTDELETE, S.DEFAULT_, S.IDCONFIDENTIALITY, S.IDGROUP, U.DESCRIPTION FROM SYGID_UNITADMSECURITY S INNER JOIN SYGID_UNITEADMINISTRATIVE U ON U.IDUNITEADMINISTRATIVE = S.IDUNITEADMINISTRATIVE  " &
                                        "WHERE userName = @userName AND S.idUniteAdministrative= @idUniteAdministrative"
        Dim drObj As SqlClient.SqlDataReader = Nothing
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing

        Try

            'définit la commande et les paramétres à utiliser
            cmdToExecute = New SqlClient.SqlCommand()
            cmdToExecute.CommandType = CommandType.Text
            cmdToExecute.Connection = Me.DataSourceConnection
            ' Binding happens before ExecuteReader. A command that isn't enlisted while a
            ' transaction is open on the same connection would not run inside that transaction.
            Me.Session.BindToTransaction(cmdToExecute)

            ' rempli le select avec les bons parametres et execute
            cmdToExecute.CommandText = SQLFETCHSECURITY
            MssqlCommun.AddParamToCommand(cmdToExecute, "userName", SqlDbType.VarChar, userName)
            MssqlCommun.AddParamToCommand(cmdToExecute, "idUniteAdministrative", SqlDbType.BigInt, idUniteAdministrative)
            ' SingleRow tells the provider only one row is wanted. If several rows matched, only
            ' the first is mapped.
            drObj = cmdToExecute.ExecuteReader(CommandBehavior.SingleRow)

            ' si trouvé on rempli l'objet sinon il sera vide
            If (drObj.Read()) Then
                objUniteAdmSecurity = CreateUniteAdministrativeSecurityFromDataReader(drObj)
            End If

        Catch ex As Exception
            ' The log entry and the DALException both carry the name
            ' GetUniteAdministrativeSecurity rather than the interface member name. Search for
            ' that text when tracing this method.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUniteAdministrativeSecurity'", ex)
            ' Rethrow user-friendly exception
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUniteAdministrativeSecurity") & ex.Message, ex)
        Finally
            ' The Finally block runs on both success and failure, so the command is disposed and
            ' the reader closed even when the Catch rethrows.
            If (Not cmdToExecute Is Nothing) Then cmdToExecute.Dispose()
            If ((Not drObj Is Nothing) AndAlso (Not drObj.IsClosed)) Then drObj.Close()
        End Try

        Return objUniteAdmSecurity

    End Function

    Private Function GetAllUniteAdmSecurity(ByVal userName As String, ByVal idGroup As Long, ByVal idConvention As Long, ByVal getInfosUnitAdm As Boolean) As UniteAdministrativeSecurityList Implements IUniteAdministrativeSecurityDAL.GetAllUniteAdmSecurity
        Dim objectList As New UniteAdministrativeSecurityList()
        Dim dataReader As SqlClient.SqlDataReader = Nothing
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing
        'Construction de la clause where
        Dim whereSQLstring As String = String.Empty

        Try

            'Création de la commande
            cmdToExecute = MssqlCommun.CreateMssqlTextCommand(SQLFETCHSECURITY, Me.DataSourceConnection)
            ' The command starts from the class-level query, which ends in a space, so the WHERE
            ' text appended below joins it without running into the join condition.
            Me.Session.BindToTransaction(cmdToExecute)

            ' A convention filter is applied only for positive ids. Zero or a negative value
            ' returns rows from all conventions.
            If (idConvention > 0) Then
                If (Not String.IsNullOrEmpty(whereSQLstring)) Then whereSQLstring &= " AND "
                whereSQLstring &= "idConvention=" + idConvention.ToString()
            End If

            ' The user/group filter always follows, so a convention filter, when present, needs
            ' the AND added here.
            If (Not String.IsNullOrEmpty(whereSQLstring)) Then whereSQLstring &= " AND "
            ' A group id of 0 means "look up by user". Any other value selects the group's rows
            ' and ignores userName entirely.
            If (idGroup = 0) Then
                whereSQLstring &= "username=@userName"
                ' A Nothing user name is sent as an empty string, so the parameter always has a
                ' value. Group rows, whose USERNAME is NULL, are then not returned by a user
                ' lookup.
                MssqlCommun.AddParamToCommand(cmdToExecute, "userName", SqlDbType.VarChar, If(userName, String.Empty))
            Else
                ' The group id is written into the SQL text as a number rather than passed as a
                ' parameter.
                whereSQLstring &= "idgroup=" & idGroup.ToString()
            End If


            ' The filter is appended to the text already set on the command, so CommandText must
            ' hold only the base query at this point.
            cmdToExecute.CommandText &= " WHERE " + whereSQLstring

            dataReader = cmdToExecute.ExecuteReader()

            Dim unitAdmSecurity As UniteAdministrativeSecurity = Nothing
            While (dataReader.Read())
                unitAdmSecurity = CreateUniteAdministrativeSecurityFromDataReader(dataReader)

                ' When getInfosUnitAdm is set, each row costs one extra lookup through
                ' UniteAdministrative.GetUniteAdministrative on the same session. Only the unit's
                ' Code is kept from that lookup.
                If (getInfosUnitAdm) Then unitAdmSecurity.CodeUnitAdm = UniteAdministrative.GetUniteAdministrative(Me.Session, unitAdmSecurity.Iduniteadministrative).Code

                objectList.Add(unitAdmSecurity)
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllUniteAdmSecurity'", ex)
            ' Rethrow user-friendly exception
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllUniteAdmSecurity") & ex.Message, ex)

        Finally

            If (Not cmdToExecute Is Nothing) Then cmdToExecute.Dispose()
            If ((Not dataReader Is Nothing) AndAlso (Not dataReader.IsClosed)) Then dataReader.Close()

        End Try

        ' Returns an empty list, not Nothing, when no row matched.
        Return objectList

    End Function

    ''' <summary>
    ''' Ajoute une instance de la classe UniteAdministrativeSecurity
    ''' dans la base de données
    ''' </summary>
    ''' <param name="newObject">UniteAdmSecurity à ajouter</param>
    ''' <remarks></remarks>
    Private Function SaveUniteAdmSecurity(ByVal newObject As UniteAdministrativeSecurity) As UniteAdministrativeSecurity Implements IUniteAdministrativeSecurityDAL.SaveUniteAdmSecurity

        'Instruction INSERT
        Const SQLINSERT As String = "INSERT INTO SYGID_UNITADMSECURITY (USERNAME, IDUNITEADMINISTRATIVE, GRANTREAD, GRANTADD, GRANTMODIFY, GRANTDELETE, DEFAULT_, IDCONFIDENTIALITY, IDGROUP) " & _
                                    "VALUES (@username, @iduniteadministrative, @grantread, @grantadd, @grantmodify, @grantdelete, @default_, @idconfidentiality, @idgroup)"
        ' Every column of the insert is supplied from newObject. No value is read back from the
        ' database.
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing

        Try

            With newObject

                ' Récupère une instance de la commande Insert.
                cmdToExecute = MssqlCommun.CreateMssqlTextCommand(SQLINSERT, Me.DataSourceConnection)

                ' Joint la transaction s'il y en a une
                Me.Session.BindToTransaction(cmdToExecute)

                ' An empty or Nothing UserName is stored as NULL, which is how group rows are
                ' recorded.
                If (String.IsNullOrEmpty(.UserName)) Then
                    MssqlCommun.AddParamToCommand(cmdToExecute, "username", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmdToExecute, "username", SqlDbType.VarChar, .UserName)
                End If
                MssqlCommun.AddParamToCommand(cmdToExecute, "iduniteadministrative", SqlDbType.BigInt, .Iduniteadministrative)
                MssqlCommun.AddParamToCommand(cmdToExecute, "grantread", SqlDbType.VarChar, .GrantRead)
                MssqlCommun.AddParamToCommand(cmdToExecute, "grantadd", SqlDbType.VarChar, .GrantAdd)
                MssqlCommun.AddParamToCommand(cmdToExecute, "grantmodify", SqlDbType.VarChar, .GrantModify)
                MssqlCommun.AddParamToCommand(cmdToExecute, "grantdelete", SqlDbType.VarChar, .GrantDelete)
                MssqlCommun.AddParamToCommand(cmdToExecute, "default_", SqlDbType.VarChar, .Default_)

                ' -1 is the value that means "no confidentiality" and is stored as NULL. Any other
                ' value, including 0, is written as is.
                If (.IdConfidentiality = -1) Then
                    MssqlCommun.AddParamToCommand(cmdToExecute, "idconfidentiality", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmdToExecute, "idconfidentiality", SqlDbType.BigInt, .IdConfidentiality)
                End If
                ' A group id of 0 is stored as NULL. For example, UserName "abc" with IdGroup 0
                ' gives a user row with NULL IDGROUP, while an empty UserName with IdGroup 7 gives
                ' a group row with NULL USERNAME.
                If (.IdGroup = 0) Then
                    MssqlCommun.AddParamToCommand(cmdToExecute, "idgroup", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmdToExecute, "idgroup", SqlDbType.BigInt, .IdGroup)
                End If

                ' Execute le Insert
                cmdToExecute.ExecuteNonQuery()

            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveUniteAdmSecurity'", ex)
            ' Rethrow user-friendly exception
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveUniteAdmSecurity") & ex.Message, ex)

        Finally

            ' Libère la ressource allouée à la commande Insert
            If (Not cmdToExecute Is Nothing) Then cmdToExecute.Dispose()

        End Try

        ' The same instance is returned unchanged. The insert produces no generated key that would
        ' need copying back.
        Return newObject

    End Function

    ''' <summary>
    ''' Modifie une instance de la classe UniteAdministrativeSecurity
    ''' dans la base de données
    ''' </summary>
    ''' <param name="newObject">UniteAdmSecurity à modifier</param>
    ''' <remarks></remarks>
    Private Sub UpdateUniteAdmSecurity(ByVal newObject As UniteAdministrativeSecurity) Implements IUniteAdministrativeSecurityDAL.UpdateUniteAdmSecurity

        ' Instruction Update 
        Const SQLUPDATE As String = "UPDATE SYGID_UNITADMSECURITY " & _
            "SET GRANTREAD = @grantread, GRANTADD = @grantadd, GRANTMODIFY = @grantmodify, " & _
                "GRANTDELETE = @grantdelete, DEFAULT_ = @default_, IDCONFIDENTIALITY = @idconfidentiality, IDGROUP=@idgroup " & _
            "WHERE (USERNAME = @username OR (USERNAME IS NULL AND @username IS NULL AND IDGROUP = @idgroup)) and IDUNITEADMINISTRATIVE = @iduniteadministrative"

        ' The command is disposed in Finally. The transaction, by contrast, is ended only through
        ' the commit or rollback below.
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing

        ' Pour assurer l'intégrité des données
        ' toutes les instructions SQL suivantes doivent 
        ' absolument être exécutées ou non exécutées.
        ' Si une seule échoue, la transaction
        ' complète doit échouer. Pour y arriver,
        ' nous allons assurer via un blocPosition Transactionnel,
        ' que tous les instructions s'exécutent
        ' en respectant la logique BEGIN - COMMIT/ROLLBACK.
        Dim blnTransChk As Boolean

        ' Assure la gestion de la Transaction
        If (Me.Session.TransactionState = Commun.DAL.DALSession.TransactionStates.NoTransaction) Then
            ' blnTransChk records that this call opened the transaction, so only this call commits
            ' or rolls it back. When the caller already holds a transaction, the update simply
            ' joins it and leaves the outcome to the caller.
            blnTransChk = True
            Me.Session.BeginTransaction()
        End If

        Try

            With newObject

                ' Récupère une instance de la commande Update.
                cmdToExecute = MssqlCommun.CreateMssqlTextCommand(SQLUPDATE, Me.DataSourceConnection)

                ' Joint la commande à la transaction en cours, s'il y en a une.
                Me.Session.BindToTransaction(cmdToExecute)


                ' Only the grants, the default flag, the confidentiality and the group are
                ' changed. The user name (or, for group rows, the group) and the unit together
                ' identify the row.
                MssqlCommun.AddParamToCommand(cmdToExecute, "grantread", SqlDbType.VarChar, .GrantRead)
                MssqlCommun.AddParamToCommand(cmdToExecute, "grantadd", SqlDbType.VarChar, .GrantAdd)
                MssqlCommun.AddParamToCommand(cmdToExecute, "grantmodify", SqlDbType.VarChar, .GrantModify)
                MssqlCommun.AddParamToCommand(cmdToExecute, "grantdelete", SqlDbType.VarChar, .GrantDelete)
                MssqlCommun.AddParamToCommand(cmdToExecute, "default_", SqlDbType.VarChar, .Default_)
                If (.IdConfidentiality = -1) Then
                    MssqlCommun.AddParamToCommand(cmdToExecute, "idconfidentiality", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmdToExecute, "idconfidentiality", SqlDbType.BigInt, .IdConfidentiality)
                End If
                ' @idgroup is used twice in the statement: once as the new IDGROUP value and once
                ' in the WHERE clause that matches group rows. For a group row, the group id
                ' therefore both identifies the row and is written back unchanged.
                If (.IdGroup = 0) Then
                    MssqlCommun.AddParamToCommand(cmdToExecute, "idgroup", SqlDbType.BigInt, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmdToExecute, "idgroup", SqlDbType.BigInt, .IdGroup)
                End If
                ' As in the insert, an empty or Nothing user name is passed as NULL.
                If (String.IsNullOrEmpty(.UserName)) Then
                    ' With a NULL @username, only the second branch of the WHERE can match. For
                    ' example, an empty UserName with IdGroup 7 and unit 3 updates the row where
                    ' USERNAME IS NULL, IDGROUP = 7 and IDUNITEADMINISTRATIVE = 3.
                    MssqlCommun.AddParamToCommand(cmdToExecute, "username", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmdToExecute, "username", SqlDbType.VarChar, .UserName)
                End If
                ' The unit id is not changed by the update. It only narrows the match, so moving a
                ' right to another unit means deleting it and inserting a new one.
                MssqlCommun.AddParamToCommand(cmdToExecute, "iduniteadministrative", SqlDbType.BigInt, .Iduniteadministrative)

                ' The affected-row count is not checked. When no row matches, nothing changes and
                ' no error is raised.
                cmdToExecute.ExecuteNonQuery()

                ' The commit sits inside the Try, so a failing commit also goes through the
                ' rollback and logging path below.
                If (blnTransChk) Then Me.Session.CommitTransaction()

            End With

        Catch ex As Exception

            ' The rollback happens only when this call began the transaction. Otherwise the
            ' DALException propagates and the caller's transaction is left for the caller to end.
            If (blnTransChk) Then Me.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateUniteAdmSecurity'", ex)
            ' Rethrow user-friendly exception
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateUniteAdmSecurity") & ex.Message, ex)

        Finally

            If (Not cmdToExecute Is Nothing) Then cmdToExecute.Dispose()

        End Try

    End Sub

    ' Fonction qui efface tous les droits
    Private Sub DeleteAllUniteAdmSecurity(ByVal userName As String, ByVal idConvention As Long) Implements IUniteAdministrativeSecurityDAL.DeleteAllUniteAdmSecurity

        ' Instruction Delete
        Const SQLDELETE As String = "DELETE FROM SYGID_UNITADMSECURITY " & _
            "WHERE username = @userName"

        ' Removes every right a user holds, either across all conventions or within one
        ' convention.
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing

        Try

            ' Récupère une instance de la commande Delete.
            cmdToExecute = MssqlCommun.CreateMssqlTextCommand(SQLDELETE, Me.DataSourceConnection)

            ' Joint la transaction s'il y en a une
            Me.Session.BindToTransaction(cmdToExecute)

            ' Paramètre USERNAME
            MssqlCommun.AddParamToCommand(cmdToExecute, "userName", SqlDbType.VarChar, userName)

            ' An idConvention of 0 or less deletes all of the user's rows in every convention. A
            ' positive value limits the delete to units of that convention, found through a
            ' subquery on SYGID_UNITEADMINISTRATIVE.
            If (idConvention > 0) Then
                ' filtre la suppression sur une convention
                cmdToExecute.CommandText &= " and iduniteadministrative in (select iduniteadministrative from sygid_uniteadministrative where idconvention = @idConvention)"
                ' The parameter is added only together with the text that uses it, so the
                ' parameter list always matches the placeholders in CommandText.
                MssqlCommun.AddParamToCommand(cmdToExecute, "idConvention", SqlDbType.BigInt, idConvention)
            End If

            ' Execute le DELETE
            cmdToExecute.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllUniteAdmSecurity'", ex)
            ' Rethrow user-friendly exception
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllUniteAdmSecurity") & ex.Message, ex)

        Finally

            If (Not cmdToExecute Is Nothing) Then cmdToExecute.Dispose()

        End Try

    End Sub

    ' Fonction qui efface tous les droits
    Private Sub DeleteAllUniteAdmSecurity(ByVal idGroup As Long, ByVal idConvention As Long) Implements IUniteAdministrativeSecurityDAL.DeleteAllUniteAdmSecurity

        ' Instruction Delete
        Const SQLDELETE As String = "DELETE FROM SYGID_UNITADMSECURITY " & _
            "WHERE idGroup = @idGroup"

        ' This overload differs from the one above only in the type of its first parameter.
        ' Passing a Long selects it and deletes the group's rows instead of a user's.
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing

        Try

            ' Récupère une instance de la commande Delete.
            cmdToExecute = MssqlCommun.CreateMssqlTextCommand(SQLDELETE, Me.DataSourceConnection)

            ' Joint la transaction s'il y en a une
            Me.Session.BindToTransaction(cmdToExecute)

            ' Paramètre IDGROUP
            MssqlCommun.AddParamToCommand(cmdToExecute, "idGroup", SqlDbType.BigInt, idGroup)

            ' As in the user overload, zero or a negative convention id deletes the group's rights
            ' in every convention.
            If (idConvention > 0) Then
                ' filtre la suppression sur une convention
                cmdToExecute.CommandText &= " and iduniteadministrative in (select iduniteadministrative from sygid_uniteadministrative where idconvention = @idConvention)"
                MssqlCommun.AddParamToCommand(cmdToExecute, "idConvention", SqlDbType.BigInt, idConvention)
            End If

            ' Execute le DELETE
            cmdToExecute.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllUniteAdmSecurity'", ex)
            ' Rethrow user-friendly exception
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllUniteAdmSecurity") & ex.Message, ex)

        Finally

            If (Not cmdToExecute Is Nothing) Then cmdToExecute.Dispose()

        End Try

    End Sub
    ''' <summary>
    ''' Returns only the unit ids of rows flagged DEFAULT_ = 'O' in a convention. These rows belong
    ''' to all users and groups, so the same unit id can appear once per row that names it as
    ''' default.
    ''' </summary>
    Private Function GetAllUniteAdmSecurityDefault(ByVal idConvention As Long) As SortableBindingList(Of Double) Implements IUniteAdministrativeSecurityDAL.GetAllUniteAdmSecurityDefault
        Dim objectList As New SortableBindingList(Of Double)
        Dim dataReader As SqlClient.SqlDataReader = Nothing
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing

        ' Query SQL
        Const SQLFETCHSECURITY As String = "SELECT S.USERNAME, S.IDUNITEADMINISTRATIVE, S.GRANTREAD, S.GRANTADD, S.GRANTMODIFY, S.GRANTDELETE, S.DEFAULT_, S.IDCONFIDENTIALITY, S.IDGROUP, U.DESCRIPTION FROM SYGID_UNITADMSECURITY S INNER JOIN SYGID_UNITEADMINISTRATIVE U ON U.IDUNITEADMINISTRATIVE = S.IDUNITEADMINISTRATIVE  " & _
                                        "WHERE idConvention = @idConvention AND Default_ = 'O'"
        Try
            'définit la commande et les paramétres à utiliser
            cmdToExecute = New SqlClient.SqlCommand()
            cmdToExecute.CommandType = CommandType.Text
            cmdToExecute.Connection = Me.DataSourceConnection
            Me.Session.BindToTransaction(cmdToExecute)

            ' rempli le select avec les bons parametres et execute
            cmdToExecute.CommandText = SQLFETCHSECURITY
            ' The convention filter is the only parameter. DEFAULT_ is compared with the literal
            ' 'O' in the SQL text.
            MssqlCommun.AddParamToCommand(cmdToExecute, "idConvention", SqlDbType.BigInt, idConvention)

            dataReader = cmdToExecute.ExecuteReader()

            While (dataReader.Read())
                ' Only column 1 is used. The other selected columns are read by the query but
                ' ignored here.
                objectList.Add(CreateIDUniteAdministrativeSecurityFromDataReader(dataReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllUniteAdmSecurity'", ex)
            ' Rethrow user-friendly exception
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllUniteAdmSecurity") & ex.Message, ex)

        Finally

            If (Not cmdToExecute Is Nothing) Then cmdToExecute.Dispose()
            If ((Not dataReader Is Nothing) AndAlso (Not dataReader.IsClosed)) Then dataReader.Close()

        End Try

        ' Returns an empty list when the convention has no default rows.
        Return objectList
    End Function
    Private Function GetUniteAdmSecurityDefaultForUser(ByVal idConvention As Long, ByVal userName As String) As UniteAdministrativeSecurity Implements IUniteAdministrativeSecurityDAL.GetUniteAdmSecurityDefaultForUser

        ' This instance is returned as is when the user has no default unit in the convention, so
        ' callers must check its fields rather than test for Nothing.
        Dim objUniteAdmSecurity As New UniteAdministrativeSecurity()

        Const SQLFETCHSECURITY As String = "SELECT S.USERNAME, S.IDUNITEADMINISTRATIVE, S.GRANTREAD, S.GRANTADD, S.GRANTMODIFY, S.GRANTDELETE, S.DEFAULT_, S.IDCONFIDENTIALITY, S.IDGROUP, U.DESCRIPTION FROM SYGID_UNITADMSECURITY S INNER JOIN SYGID_UNITEADMINISTRATIVE U ON U.IDUNITEADMINISTRATIVE = S.IDUNITEADMINISTRATIVE  " &
                                        "WHERE idConvention = @idConvention AND userName = @userName AND Default_ = 'O' "

        Dim drObj As SqlClient.SqlDataReader = Nothing
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing

        Try

            'définit la commande et les paramétres à utiliser
            cmdToExecute = New SqlClient.SqlCommand()
            cmdToExecute.CommandType = CommandType.Text
            cmdToExecute.Connection = Me.DataSourceConnection
            Me.Session.BindToTransaction(cmdToExecute)

            ' rempli le select avec les bons parametres et execute
            cmdToExecute.CommandText = SQLFETCHSECURITY
            MssqlCommun.AddParamToCommand(cmdToExecute, "idConvention", SqlDbType.BigInt, idConvention)
            MssqlCommun.AddParamToCommand(cmdToExecute, "userName", SqlDbType.VarChar, userName)
            ' The query has no ORDER BY. If a user has several default rows in the convention,
            ' which one comes first is up to the database.
            drObj = cmdToExecute.ExecuteReader(CommandBehavior.SingleRow)

            ' si trouvé on rempli l'objet sinon il sera vide
            If (drObj.Read()) Then
                objUniteAdmSecurity = CreateUniteAdministrativeSecurityFromDataReader(drObj)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUniteAdmSecurityDefaultForUser'", ex)
            ' Rethrow user-friendly exception
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUniteAdmSecurityDefaultForUser") & ex.Message, ex)
        Finally
            If (Not cmdToExecute Is Nothing) Then cmdToExecute.Dispose()
            ' The reader is closed only when it was opened and is still open, so a failure before
            ' ExecuteReader doesn't cause a second error here.
            If ((Not drObj Is Nothing) AndAlso (Not drObj.IsClosed)) Then drObj.Close()
        End Try

        Return objUniteAdmSecurity

    End Function

    ''' <summary>
    ''' Returns the distinct codes of units on which the user holds GRANTREAD = 'O', limited to the
    ''' listed conventions when the list is not empty. A Nothing list fails at Count and surfaces as
    ''' a DALException.
    ''' </summary>
    Private Function GetUniteAdmCodeGrantReadForUser(idConventionList As List(Of Long), ByVal userName As String) As List(Of String) Implements IUniteAdministrativeSecurityDAL.GetUniteAdmCodeGrantReadForUser
        Dim codeList As List(Of String) = New List(Of String)

        Const SQLFETCHSECURITY As String = "SELECT DISTINCT U.CODE FROM SYGID_UNITADMSECURITY S INNER JOIN SYGID_UNITEADMINISTRATIVE U ON U.IDUNITEADMINISTRATIVE = S.IDUNITEADMINISTRATIVE  " &
                                        "WHERE userName = @userName AND GRANTREAD = 'O'"

        Dim drObj As SqlClient.SqlDataReader = Nothing
        Dim cmdToExecute As SqlClient.SqlCommand = Nothing

        Try

            'définit la commande et les paramétres à utiliser
            cmdToExecute = New SqlClient.SqlCommand()
            cmdToExecute.CommandType = CommandType.Text
            cmdToExecute.Connection = Me.DataSourceConnection
            Me.Session.BindToTransaction(cmdToExecute)

            cmdToExecute.CommandText = SQLFETCHSECURITY
            ' An empty list adds no convention filter, so codes from every convention are
            ' returned.
            If (idConventionList.Count > 0) Then
                Dim sbConventions As New StringBuilder

                'Construction du CSV
                For Each idConv As Long In idConventionList
                    ' Each id is written as a number preceded by a comma. For example, {4, 9}
                    ' builds ",4,9", which becomes "4,9" after the first character is removed, and
                    ' the filter appended is " AND idConvention in (4,9)".
                    sbConventions.Append("," + idConv.ToString())
                Next
                ' Removes the leading comma. The list was checked to be non-empty, so there is
                ' always a character to remove.
                sbConventions.Remove(0, 1)

                'ajout du filtre sur convention
                cmdToExecute.CommandText &= " AND idConvention in (" + sbConventions.ToString() + ")"
            End If

            ' rempli le select avec les bons parametres et execute
            MssqlCommun.AddParamToCommand(cmdToExecute, "userName", SqlDbType.VarChar, userName)
            drObj = cmdToExecute.ExecuteReader()

            'Rempli la liste avec les codes
            While drObj.Read()
                ' CODE is read without a DBNull check, so every matching unit must have a code.
                ' DISTINCT in the query means each code is added only once.
                codeList.Add(BaseDAL.EncodeString(drObj.GetString(0)))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetUniteAdmCodeGrantReadForUser'", ex)
            ' Rethrow user-friendly exception
            Throw New DALException(String.Format(ERRORMESSAGE, "GetUniteAdmCodeGrantReadForUser") & ex.Message, ex)
        Finally
            If (Not cmdToExecute Is Nothing) Then cmdToExecute.Dispose()
            If ((Not drObj Is Nothing) AndAlso (Not drObj.IsClosed)) Then drObj.Close()
        End Try

        ' Returns an empty list when the user has no read grant on any unit in scope.
        Return codeList
    End Function

#End Region

End Class
