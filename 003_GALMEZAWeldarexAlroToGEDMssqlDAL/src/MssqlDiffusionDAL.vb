' Reads and writes diffusion destinations (DIFF_DESTINATION rows) and diffusion objects
' (DIFF_OBJECT rows joined to OBJET) in SQL Server, mapping them to and from DiffusionDestination
' and DiffusionObject with parameterised text commands on the session's connection. Every write
' method follows the same shape. It opens a transaction only when the session has none, binds the
' command to the session, adds parameters and executes, then commits or rolls back only a
' transaction it opened itself. This lets a caller group several writes in one outer transaction.
' Read methods bind to the same session and pass each row to one of two private mappers, whose
' column ordinals must match the SELECT lists. Any failure other than a missing record is logged
' through the shared logger and rethrown as a DALException wrapping the original error.
Imports System.Text
Imports System.ComponentModel
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL


Public Class MssqlDiffusionDAL
    Inherits BaseDAL
    Implements IDiffusionDAL

#Region " Contantes "

    ''' <summary>
    ''' Composite format whose {0} receives the failing method's name, and each catch appends the
    ''' inner message. For example, a timeout in UpdateDiffusionObject becomes "...execute the
    ''' 'UpdateDiffusionObject' command on the Mssql data source: " followed by the timeout text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' The column order fixes the ordinals read by CreateDiffusionDestinationObjectFromDataReader,
    ''' from ID at 0 to USEFILETITLE at 17, so adding or moving a column means changing those
    ''' ordinals too. Callers append their own WHERE clause, so the text must end without one.
    ''' </summary>
    Private Const SQLFETCHDIFFUSIONDESTINATION As String = _
    "SELECT ID, TYPE, DESCRIPTION, VALUEDIFF, USERLOGIN, USERPASSWORD, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, DIFFUSEXMLFILE, SENDTO, CC, CCC, SUBJECT, MESSAGEBODY, PORTAL_PATH, USEFILETITLE FROM DIFF_DESTINATION"

    ''' <summary>
    ''' Same eight columns in the same order as the inline query of FetchDiffusionObjectList,
    ''' matching ordinals 0 to 7 in CreateDiffusionObjectObjectFromDataReader.
    ''' FetchDiffObjectListByIdObject appends its WHERE clause to this text.
    ''' </summary>
    Private Const SQLFETCHDIFFUSIONOBJECT As String =
    "SELECT IDDIFFOBJ, IDOBJECT, IDDIFFDEST, LASTDIFFUSION, TITRE, MODIFIELE, TYPE, DIFFUSIONFORMATPIC FROM DIFF_OBJECT INNER JOIN OBJET ON DIFF_OBJECT.IDOBJECT = OBJET.ID"

#End Region

#Region " Attributes "

    ''' <summary>
    ''' Shared by every instance of the class. Each catch logs the original exception here before
    ''' wrapping it, so the full error is kept in the log even though callers only see DALException.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

#End Region

#Region " Properties "

    ''' <summary>
    ''' Casts the session's connection to SqlConnection, so a session holding another connection
    ''' type raises InvalidCastException when the first command is built. Every command in the class
    ''' runs on this one connection, which is what allows them all to share the session's
    ''' transaction.
    ''' </summary>
    Private ReadOnly Property ConnexionMssql() As SqlClient.SqlConnection
        Get
            Return CType(Me.Session.Connection, SqlClient.SqlConnection)
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Deletes one destination row by primary key. The ExecuteNonQuery count is not checked, so an
    ''' id that matches no row changes nothing and raises no error. DIFF_OBJECT rows pointing to
    ''' this destination are not touched here.
    ''' </summary>
    Private Sub DeleteDiffusionDestination(ByVal id As Long) Implements GED.DAL.IDiffusionDAL.DeleteDiffusionDestination
        Const SQL As String = "DELETE FROM Diff_Destination" & " WHERE id = @id"
        Dim mustCloseTransaction As Boolean
        Dim cmd As SqlClient.SqlCommand = Nothing

        'Debut de transaction
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ' Only a transaction opened here is committed or rolled back here. When the caller
            ' already has one open, this method joins it and leaves the outcome to the caller,
            ' even when the command fails.
            mustCloseTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL, Me.ConnexionMssql)
            ' Binding comes before execution because ADO.NET rejects a command whose connection
            ' has a pending local transaction unless the command is enlisted in it.
            Me.Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)

            'Execution de la requête
            cmd.ExecuteNonQuery()

            'Commit de la transaction
            If mustCloseTransaction Then Me.Session.CommitTransaction()
        Catch ex As Exception
            'RollBack de la transaction
            If mustCloseTransaction Then Me.Session.RollbackTransaction()

            ' When this method opened the transaction, it has already been rolled back by this
            ' point. The original exception travels on as the InnerException of the DALException.
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDiffusionDestination'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDiffusionDestination") & ex.Message, ex)
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads one destination by id. The command is built, bound and given its parameter before the
    ''' Try, so a failure at that stage escapes without being wrapped in DALException. A missing row
    ''' raises RecordInexistantException, and the first Catch rethrows it untouched so callers can
    ''' tell "not found" from a data-source failure.
    ''' </summary>
    Private Function FetchDiffusionDestination(ByVal id As Long) As DiffusionDestination Implements GED.DAL.IDiffusionDAL.FetchDiffusionDestination
        Dim cmd As SqlClient.SqlCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHDIFFUSIONDESTINATION & " WHERE id = @dataid", Me.ConnexionMssql)
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim retVal As DiffusionDestination = Nothing

        'Association avec la session
        Me.Session.BindToTransaction(cmd)

        'Ajout des paramètres requis
        MssqlCommun.AddParamToCommand(cmd, "dataid", SqlDbType.BigInt, id)

        Try
            ' SingleRow lets the provider stop after the first row. Only one Read is made, so if
            ' several rows shared the id, only the first would be mapped.
            dr = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If dr.Read Then
                'Constitution de l'objet de valeur
                retVal = Me.CreateDiffusionDestinationObjectFromDataReader(dr)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond à la convention ID #" & id)
            End If
        Catch ex As RecordInexistantException
            ' A bare Throw keeps the original type and stack trace. Without this clause the
            ' general Catch below would wrap the not-found case in DALException like any other
            ' error.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchDiffusionDestination'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchDiffusionDestination") & ex.Message, ex)
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            If Not (dr Is Nothing) AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        'Retour
        Return retVal
    End Function

    ''' <summary>
    ''' Inserts a destination and returns the same instance with Id set to the identity value
    ''' generated by the database. Optional text fields that are Nothing or empty are stored as
    ''' NULL, while Description and the audit fields are sent as they are.
    ''' </summary>
    Private Function InsertDiffusionDestination(ByVal newObj As DiffusionDestination) As DiffusionDestination Implements GED.DAL.IDiffusionDAL.InsertDiffusionDestination
        Dim mustCloseTransaction As Boolean
        Dim cmd As SqlClient.SqlCommand = Nothing
        Dim paramIdentity As SqlClient.SqlParameter

        'Debut de transaction
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCloseTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            cmd = New SqlClient.SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnexionMssql
            'Association avec la session
            Me.Session.BindToTransaction(cmd)

            'Préparation du SQL
            cmd.CommandText = "INSERT INTO Diff_Destination (type, description, valuediff, userlogin, userpassword, creele, creepar, modifiele, modifiepar, diffusexmlfile, sendto, cc, ccc, subject, messagebody, portal_path, usefiletitle)" & _
                                         " VALUES (@type, @description, @valuediff, @userlogin, @userpassword, @creele, @creepar, @modifiele, @modifiepar, @diffusexmlfile, @sendto, @cc, @ccc, @subject, @messagebody, @portalpath, @usefiletitle) SET @Id = SCOPE_IDENTITY()"

            'Ajout des paramètres requis
            With newObj
                ' Type is sent as the decimal text of its enum's underlying value under an Int
                ' parameter type; for example, a TypeDest member with value 2 is sent as "2".
                MssqlCommun.AddParamToCommand(cmd, "type", SqlDbType.Int, CInt(.Type).ToString)
                MssqlCommun.AddParamToCommand(cmd, "description", SqlDbType.VarChar, .Description)
                ' String.IsNullOrEmpty maps both Nothing and "" to DBNull. An empty value is
                ' therefore stored as NULL, and after a fetch the property is left at its default.
                ' The same rule applies to every optional text field below.
                If String.IsNullOrEmpty(.ValueDiffusion) Then
                    MssqlCommun.AddParamToCommand(cmd, "valuediff", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "valuediff", SqlDbType.VarChar, .ValueDiffusion)
                End If
                If String.IsNullOrEmpty(.UserLogin) Then
                    MssqlCommun.AddParamToCommand(cmd, "userlogin", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "userlogin", SqlDbType.VarChar, .UserLogin)
                End If
                If String.IsNullOrEmpty(.UserPassword) Then
                    MssqlCommun.AddParamToCommand(cmd, "userpassword", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "userpassword", SqlDbType.VarChar, .UserPassword)
                End If
                ' Called before the four audit parameters are read so that they carry the values
                ' this call sets on the object. Moving the call after them would send the previous
                ' values.
                .ModifyDateCreeUserProperties()
                MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                ' Booleans are written through GetCharFromBoolean and read back through
                ' SetBooleanFromChar in the mapper, so both must agree on the character stored in
                ' the VARCHAR column.
                MssqlCommun.AddParamToCommand(cmd, "diffusexmlfile", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.DiffuseXMLFile))
                If String.IsNullOrEmpty(.SendTo) Then
                    MssqlCommun.AddParamToCommand(cmd, "sendto", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "sendto", SqlDbType.VarChar, .SendTo)
                End If
                If String.IsNullOrEmpty(.CC) Then
                    MssqlCommun.AddParamToCommand(cmd, "cc", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "cc", SqlDbType.VarChar, .CC)
                End If
                If String.IsNullOrEmpty(.CCC) Then
                    MssqlCommun.AddParamToCommand(cmd, "ccc", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "ccc", SqlDbType.VarChar, .CCC)
                End If
                If String.IsNullOrEmpty(.Subject) Then
                    MssqlCommun.AddParamToCommand(cmd, "subject", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "subject", SqlDbType.VarChar, .Subject)
                End If
                If String.IsNullOrEmpty(.MessageBody) Then
                    MssqlCommun.AddParamToCommand(cmd, "messagebody", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "messagebody", SqlDbType.VarChar, .MessageBody)
                End If
                If String.IsNullOrEmpty(.PortalPath) Then
                    MssqlCommun.AddParamToCommand(cmd, "portalpath", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "portalpath", SqlDbType.VarChar, .PortalPath)
                End If
                MssqlCommun.AddParamToCommand(cmd, "usefiletitle", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.UseFileTitle))
            End With

            'Ajout du paramètre de sortie
            paramIdentity = New SqlClient.SqlParameter("@Id", SqlDbType.BigInt)
            ' SCOPE_IDENTITY() in the same batch returns the identity created by this INSERT, not
            ' one created by a trigger. The output parameter carries that value back once the
            ' command has run.
            paramIdentity.Direction = ParameterDirection.Output
            cmd.Parameters.Add(paramIdentity)

            cmd.ExecuteNonQuery()
            'Commit de la transaction
            If mustCloseTransaction Then Me.Session.CommitTransaction()

            ' The id is read from the output parameter only after ExecuteNonQuery returns. The
            ' caller's object is updated in place, so the returned reference is newObj itself.
            newObj.Id = CLng(paramIdentity.Value)
        Catch ex As Exception
            'RollBack de la transaction
            If mustCloseTransaction Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertDiffusionDestination'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertDiffusionDestination") & ex.Message, ex)
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
        End Try

        Return newObj
    End Function

    ''' <summary>
    ''' Rewrites every editable column of the destination whose id equals obj.Id. creele and creepar
    ''' are left out of the SET list, so the creation audit values survive updates. An id matching
    ''' no row changes nothing and raises no error.
    ''' </summary>
    Private Sub UpdateDiffusionDestination(ByVal obj As DiffusionDestination) Implements GED.DAL.IDiffusionDAL.UpdateDiffusionDestination
        Dim cmd As SqlClient.SqlCommand = Nothing
        Dim mustCloseTransaction As Boolean

        'Debut de transaction
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCloseTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            cmd = New SqlClient.SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnexionMssql
            'Association avec la session
            Me.Session.BindToTransaction(cmd)

            'Préparation du SQL
            cmd.CommandText = "UPDATE Diff_Destination SET" & _
                              " type=@type" & _
                              ", description=@description" & _
                              ", valuediff=@valuediff" & _
                              ", userlogin=@userlogin" & _
                              ", userpassword=@userpassword" & _
                              ", modifiele=@modifiele" & _
                              ", modifiepar=@modifiepar" & _
                              ", diffusexmlfile=@diffusexmlfile" & _
                              ", sendto=@sendto" & _
                              ", cc=@cc" & _
                              ", ccc=@ccc" & _
                              ", subject=@subject" & _
                              ", messagebody=@messagebody" & _
                              ", portal_path=@portalpath " & _
                              ", usefiletitle=@usefiletitle" & _
                              " WHERE id = @dataId"

            'Ajout des paramètres requis
            With obj
                MssqlCommun.AddParamToCommand(cmd, "type", SqlDbType.Int, CInt(.Type).ToString)
                MssqlCommun.AddParamToCommand(cmd, "description", SqlDbType.VarChar, .Description)
                If String.IsNullOrEmpty(.ValueDiffusion) Then
                    MssqlCommun.AddParamToCommand(cmd, "valuediff", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "valuediff", SqlDbType.VarChar, .ValueDiffusion)
                End If
                If String.IsNullOrEmpty(.UserLogin) Then
                    MssqlCommun.AddParamToCommand(cmd, "userlogin", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "userlogin", SqlDbType.VarChar, .UserLogin)
                End If
                If String.IsNullOrEmpty(.UserPassword) Then
                    MssqlCommun.AddParamToCommand(cmd, "userpassword", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "userpassword", SqlDbType.VarChar, .UserPassword)
                End If
                ' Refreshes only the modification audit fields, right before they are read into
                ' @modifiele and @modifiepar.
                .ModifyDateModifUserProperties()
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                MssqlCommun.AddParamToCommand(cmd, "diffusexmlfile", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.DiffuseXMLFile))
                ' Parameters are matched by name, not position, so adding @dataId among the SET
                ' values still feeds the WHERE clause correctly.
                MssqlCommun.AddParamToCommand(cmd, "dataId", SqlDbType.BigInt, .Id)
                If String.IsNullOrEmpty(.SendTo) Then
                    MssqlCommun.AddParamToCommand(cmd, "sendto", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "sendto", SqlDbType.VarChar, .SendTo)
                End If
                If String.IsNullOrEmpty(.CC) Then
                    MssqlCommun.AddParamToCommand(cmd, "cc", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "cc", SqlDbType.VarChar, .CC)
                End If
                If String.IsNullOrEmpty(.CCC) Then
                    MssqlCommun.AddParamToCommand(cmd, "ccc", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "ccc", SqlDbType.VarChar, .CCC)
                End If
                If String.IsNullOrEmpty(.Subject) Then
                    MssqlCommun.AddParamToCommand(cmd, "subject", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "subject", SqlDbType.VarChar, .Subject)
                End If
                If String.IsNullOrEmpty(.MessageBody) Then
                    MssqlCommun.AddParamToCommand(cmd, "messagebody", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "messagebody", SqlDbType.VarChar, .MessageBody)
                End If
                If String.IsNullOrEmpty(.PortalPath) Then
                    MssqlCommun.AddParamToCommand(cmd, "portalpath", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "portalpath", SqlDbType.VarChar, .PortalPath)
                End If
                MssqlCommun.AddParamToCommand(cmd, "usefiletitle", SqlDbType.VarChar, MssqlCommun.GetCharFromBoolean(.UseFileTitle))
            End With

            cmd.ExecuteNonQuery()
            'Commit de la transaction
            If mustCloseTransaction Then Me.Session.CommitTransaction()
        Catch ex As Exception
            'RollBack de la transaction
            If mustCloseTransaction Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDiffusionDestination'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDiffusionDestination") & ex.Message, ex)
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns every destination row with no filter. An empty table yields an empty list rather
    ''' than Nothing.
    ''' </summary>
    Private Function FetchDiffusionDestinationList() As SortableBindingList(Of DiffusionDestination) Implements GED.DAL.IDiffusionDAL.FetchDiffusionDestinationList
        Dim cmd As SqlClient.SqlCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHDIFFUSIONDESTINATION, Me.ConnexionMssql)
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim list As New SortableBindingList(Of DiffusionDestination)

        'Association avec la session
        Me.Session.BindToTransaction(cmd)

        Try
            dr = cmd.ExecuteReader
            ' No ORDER BY is given, so the list keeps whatever row order the server returns.
            While dr.Read
                'Constitution objet + ajout à la liste
                list.Add(Me.CreateDiffusionDestinationObjectFromDataReader(dr))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchDiffusionDestinationList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchDiffusionDestinationList") & ex.Message, ex)
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            If Not (dr Is Nothing) AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        'Retour
        Return list
    End Function

    ''' <summary>
    ''' Builds a destination from the reader's current row using fixed ordinals that follow
    ''' SQLFETCHDIFFUSIONDESTINATION. The reader is only read at its current position, and advancing
    ''' it is left to the callers.
    ''' </summary>
    Private Function CreateDiffusionDestinationObjectFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As DiffusionDestination
        Dim obj As New DiffusionDestination

        With objReader
            ' GetInt64 and GetDateTime require the column's SQL type to match (bigint, datetime);
            ' any other type throws InvalidCastException, which the calling fetch wraps in
            ' DALException.
            obj.Id = .GetInt64(0)
            ' TYPE is read as a decimal column and converted to Int32 before the enum cast, so a
            ' stored 2 becomes the TypeDest member with value 2. Convert.ToInt32 rounds a
            ' fractional part to the nearest even integer, so 2.5 would also give 2.
            obj.Type = CType(Convert.ToInt32(.GetDecimal(1)), DiffusionDestination.TypeDest)
            ' Description has no IsDBNull check, so a NULL in that column makes GetString throw
            ' and the calling fetch fails with DALException.
            obj.Description = BaseDAL.EncodeString(.GetString(2))
            ' Optional columns are assigned only when not NULL, so a NULL leaves the property at
            ' whatever the DiffusionDestination constructor set. Every string passes through
            ' BaseDAL.EncodeString before assignment.
            If Not .IsDBNull(3) Then obj.ValueDiffusion = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then obj.UserLogin = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then obj.UserPassword = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then obj.CreerLe = .GetDateTime(6)
            If Not .IsDBNull(7) Then obj.CreerPar = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then obj.ModifieLe = .GetDateTime(8)
            If Not .IsDBNull(9) Then obj.ModifiePar = BaseDAL.EncodeString(.GetString(9))
            ' DIFFUSEXMLFILE and USEFILETITLE hold the character written by GetCharFromBoolean on
            ' insert and update; SetBooleanFromChar turns it back into the Boolean.
            If Not .IsDBNull(10) Then obj.DiffuseXMLFile = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(10)))
            If Not .IsDBNull(11) Then obj.SendTo = BaseDAL.EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then obj.CC = BaseDAL.EncodeString(.GetString(12))
            If Not .IsDBNull(13) Then obj.CCC = BaseDAL.EncodeString(.GetString(13))
            If Not .IsDBNull(14) Then obj.Subject = BaseDAL.EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then obj.MessageBody = BaseDAL.EncodeString(.GetString(15))
            If Not .IsDBNull(16) Then obj.PortalPath = BaseDAL.EncodeString(.GetString(16))
            If Not .IsDBNull(17) Then obj.UseFileTitle = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(17)))
        End With

        Return obj
    End Function

    ''' <summary>
    ''' Lists the non-deleted diffusion objects for one destination within one convention, and both
    ''' filters must match. The query repeats the columns of SQLFETCHDIFFUSIONOBJECT, so a change to
    ''' either must be mirrored in the other and in the mapper's ordinals. Under SQL comparison
    ''' rules, rows whose SUPPRIME is NULL also fail the &lt;&gt; 'O' test and are left out.
    ''' </summary>
    Private Function FetchDiffusionObjectList(ByVal idDiffDest As Long, ByVal conventionID As Long) As SortableBindingList(Of DiffusionObject) Implements GED.DAL.IDiffusionDAL.FetchDiffusionObjectList
        Dim cmd As SqlClient.SqlCommand = MssqlCommun.CreateMssqlTextCommand("SELECT IDDIFFOBJ, IDOBJECT, IDDIFFDEST, LASTDIFFUSION, TITRE, MODIFIELE, TYPE, DIFFUSIONFORMATPIC FROM DIFF_OBJECT INNER JOIN OBJET ON DIFF_OBJECT.IDOBJECT = OBJET.ID WHERE IDCONVENTION=@idconvention and iddiffdest=@iddiffdest and SUPPRIME <> 'O'", Me.ConnexionMssql)
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim list As New SortableBindingList(Of DiffusionObject)

        'Association avec la session
        Me.Session.BindToTransaction(cmd)

        MssqlCommun.AddParamToCommand(cmd, "idconvention", SqlDbType.BigInt, conventionID)
        MssqlCommun.AddParamToCommand(cmd, "iddiffdest", SqlDbType.BigInt, idDiffDest)

        Try
            dr = cmd.ExecuteReader
            While dr.Read
                'Constitution objet + ajout à la liste
                list.Add(Me.CreateDiffusionObjectObjectFromDataReader(dr))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchDiffusionObjectList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchDiffusionObjectList") & ex.Message, ex)
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            If Not (dr Is Nothing) AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        'Retour
        Return list
    End Function

    ''' <summary>
    ''' Inserts a link between an object and a destination and returns the same instance with Id
    ''' taken from SCOPE_IDENTITY(). It follows the same open-or-join transaction rule as the other
    ''' write methods.
    ''' </summary>
    Private Function InsertDiffusionObject(ByVal newObj As DiffusionObject) As DiffusionObject Implements GED.DAL.IDiffusionDAL.InsertDiffusionObject
        Dim mustCloseTransaction As Boolean
        Dim cmd As SqlClient.SqlCommand = Nothing
        Dim paramIdentity As SqlClient.SqlParameter

        'Debut de transaction
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCloseTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            cmd = New SqlClient.SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnexionMssql
            'Association avec la session
            Me.Session.BindToTransaction(cmd)

            'Préparation du SQL
            cmd.CommandText = "INSERT INTO Diff_Object " & _
                                         "(idobject, iddiffdest, lastdiffusion, diffusionFormatPic) " & _
                                         "VALUES (@idobject, @iddiffdest, @lastdiffusion, @diffusionFormatPic) " & _
                                             " SET @Id = SCOPE_IDENTITY()"

            'Ajout des paramètres requis
            With newObj
                MssqlCommun.AddParamToCommand(cmd, "idobject", SqlDbType.BigInt, .IdObject)
                MssqlCommun.AddParamToCommand(cmd, "iddiffdest", SqlDbType.BigInt, .IdDiffDest)
                ' Nothing for a Date is DateTime.MinValue (01/01/0001), which SQL Server's
                ' DATETIME cannot store because its range starts in 1753. An unset LastDiffusion
                ' is therefore written as NULL, and the mapper leaves the property at MinValue
                ' when it reads that NULL back.
                If Date.Compare(.LastDiffusion, Nothing) = 0 Then
                    'La valeur = 01/01/0001 00:00:00 donc on met null
                    MssqlCommun.AddParamToCommand(cmd, "lastdiffusion", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "lastdiffusion", SqlDbType.DateTime, .LastDiffusion)
                End If
                ' Comparing the enum with Nothing tests for its zero value, which is stored as
                ' NULL. Any other member goes through CStr, which yields the underlying number as
                ' text; for example, a member with value 3 is stored as "3".
                If (.DiffusionFormatPicObj = Nothing) Then
                    'La valeur = 0 donc on met null
                    MssqlCommun.AddParamToCommand(cmd, "diffusionFormatPic", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "diffusionFormatPic", SqlDbType.VarChar, CStr(.DiffusionFormatPicObj))
                End If

            End With

            'Ajout du paramètre de sortie
            paramIdentity = New SqlClient.SqlParameter("@Id", SqlDbType.BigInt)
            paramIdentity.Direction = ParameterDirection.Output
            cmd.Parameters.Add(paramIdentity)

            cmd.ExecuteNonQuery()
            'Commit de la transaction
            If mustCloseTransaction Then Me.Session.CommitTransaction()

            ' As for destinations, the identity is read once execution has finished and is written
            ' onto the caller's object.
            newObj.Id = CLng(paramIdentity.Value)
        Catch ex As Exception
            'RollBack de la transaction
            If mustCloseTransaction Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertDiffusionObject'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertDiffusionObject") & ex.Message, ex)
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
        End Try

        Return newObj
    End Function

    ''' <summary>
    ''' Updates only LASTDIFFUSION and DIFFUSIONFORMATPIC of the link identified by obj.Id. IdObject
    ''' and IdDiffDest are never changed by this method, so it cannot move a link to another object
    ''' or destination.
    ''' </summary>
    Private Sub UpdateDiffusionObject(ByVal obj As DiffusionObject) Implements GED.DAL.IDiffusionDAL.UpdateDiffusionObject
        Dim cmd As SqlClient.SqlCommand = Nothing
        Dim mustCloseTransaction As Boolean

        'Debut de transaction
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCloseTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            cmd = New SqlClient.SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.ConnexionMssql
            'Association avec la session
            Me.Session.BindToTransaction(cmd)

            'Préparation du SQL
            cmd.CommandText = "UPDATE Diff_Object SET" & _
                              " lastdiffusion=@lastdiffusion" & _
                              ", diffusionFormatPic=@diffusionFormatPic" & _
                              " WHERE iddiffobj = @id"

            'Ajout des paramètres requis
            With obj
                ' Same MinValue-to-NULL rule as on insert, so resetting LastDiffusion on the
                ' object clears the column.
                If Date.Compare(.LastDiffusion, Nothing) = 0 Then
                    'La valeur = 01/01/0001 00:00:00 donc on met null
                    MssqlCommun.AddParamToCommand(cmd, "lastdiffusion", SqlDbType.DateTime, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "lastdiffusion", SqlDbType.DateTime, .LastDiffusion)
                End If
                ' A zero enum value means NULL here as well, so the insert and update paths write
                ' the same representation.
                If (.DiffusionFormatPicObj = Nothing) Then
                    'La valeur = 0 donc on met null
                    MssqlCommun.AddParamToCommand(cmd, "diffusionFormatPic", SqlDbType.VarChar, DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "diffusionFormatPic", SqlDbType.VarChar, CStr(.DiffusionFormatPicObj))
                End If

                ' obj.Id is the IDDIFFOBJ key, filled in by InsertDiffusionObject or by the
                ' mapper. An Id that matches no row leaves the table unchanged without raising an
                ' error.
                MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, .Id)
            End With

            cmd.ExecuteNonQuery()
            'Commit de la transaction
            If mustCloseTransaction Then Me.Session.CommitTransaction()
        Catch ex As Exception
            'RollBack de la transaction
            If mustCloseTransaction Then Me.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDiffusionObject'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDiffusionObject") & ex.Message, ex)
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Removes one link by its IDDIFFOBJ key under the same open-or-join transaction rule. An id
    ''' matching no row changes nothing and raises no error.
    ''' </summary>
    Private Sub DeleteDiffusionObject(ByVal id As Long) Implements GED.DAL.IDiffusionDAL.DeleteDiffusionObject
        Const SQL As String = "DELETE FROM Diff_Object" & " WHERE iddiffobj = @id"
        Dim mustCloseTransaction As Boolean
        Dim cmd As SqlClient.SqlCommand = Nothing

        'Debut de transaction
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCloseTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL, Me.ConnexionMssql)
            Me.Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)

            'Execution de la requête
            cmd.ExecuteNonQuery()

            'Commit de la transaction
            If mustCloseTransaction Then Me.Session.CommitTransaction()
        Catch ex As Exception
            'RollBack de la transaction
            If mustCloseTransaction Then Me.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDiffusionObject'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDiffusionObject") & ex.Message, ex)
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Lists the non-deleted links of one object across all destinations by appending a filter to
    ''' SQLFETCHDIFFUSIONOBJECT. Rows whose SUPPRIME is NULL are excluded here as well, because they
    ''' fail the &lt;&gt; 'O' comparison.
    ''' </summary>
    Private Function FetchDiffObjectListByIdObject(ByVal id As Long) As SortableBindingList(Of GED.DiffusionObject) Implements GED.DAL.IDiffusionDAL.FetchDiffObjectListByIdObject
        Dim cmd As SqlClient.SqlCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHDIFFUSIONOBJECT & " WHERE idobject=@idobject and SUPPRIME <> 'O'", Me.ConnexionMssql)
        Dim dr As SqlClient.SqlDataReader = Nothing
        Dim list As New SortableBindingList(Of DiffusionObject)

        'Association avec la session
        Me.Session.BindToTransaction(cmd)

        MssqlCommun.AddParamToCommand(cmd, "idobject", SqlDbType.BigInt, id)

        Try
            dr = cmd.ExecuteReader
            While dr.Read
                'Constitution objet + ajout à la liste
                list.Add(Me.CreateDiffusionObjectObjectFromDataReader(dr))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchDiffObjectListByIdObject'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchDiffObjectListByIdObject") & ex.Message, ex)
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            If Not (dr Is Nothing) AndAlso Not dr.IsClosed Then dr.Close()
        End Try

        'Retour
        Return list
    End Function

    ''' <summary>
    ''' Maps the eight columns of the diffusion-object queries by ordinal. IDDIFFOBJ, IDOBJECT and
    ''' IDDIFFDEST are read without NULL checks and must be bigint.
    ''' </summary>
    Private Function CreateDiffusionObjectObjectFromDataReader(ByRef objReader As SqlClient.SqlDataReader) As DiffusionObject
        Dim obj As New DiffusionObject

        With objReader
            obj.Id = .GetInt64(0)
            obj.IdObject = .GetInt64(1)
            obj.IdDiffDest = .GetInt64(2)
            If Not .IsDBNull(3) Then obj.LastDiffusion = .GetDateTime(3)
            If Not .IsDBNull(4) Then obj.TitleObj = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then obj.ModifiedOnObj = .GetDateTime(5)
            ' TYPE is a decimal column converted to Int32 and cast to GEDObjetTypes, the same way
            ' destination types are read.
            If Not .IsDBNull(6) Then obj.TypeObj = CType(Convert.ToInt32(.GetDecimal(6)), GEDObjetTypes)
            ' CType converts the stored text back to the enum by parsing it as a number, reversing
            ' the CStr used on write; "3" gives the member with value 3. Text that is not numeric
            ' throws, and the fetch fails with DALException.
            If Not .IsDBNull(7) Then obj.DiffusionFormatPicObj = CType(BaseDAL.EncodeString(.GetString(7)), DiffusionObject.DiffusionFormatPic)
        End With

        Return obj
    End Function

#End Region

End Class
