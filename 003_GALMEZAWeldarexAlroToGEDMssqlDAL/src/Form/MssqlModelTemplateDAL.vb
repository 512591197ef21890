' Stores and reads ModelTemplate records in the SQL Server table CSP_MODEL_TEMPLATE, running every
' command on the connection and transaction of the session inherited from BaseDAL. Read queries
' join each template to its OBJET row, keep only rows whose SUPPRIME is 'N', and turn each result
' row into an object through CreateModelFromDataReader. Delete and Save start, commit and roll
' back a transaction themselves only when the session has none open; otherwise they leave that to
' the caller. Errors are logged and rethrown as DALException carrying the command name, except a
' missing record in Get, which is rethrown as it is.
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.Commun.Enums

Namespace Form
Public Class MssqlModelTemplateDAL
    Inherits BaseDAL
    Implements IModelTemplateDAL


#Region " Constants (Requêtes SQL)"
    ''' <summary>
    ''' Format template: {0} receives the command name, and the caller appends the inner exception's
    ''' message after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Const SQL_DELETE As String = "DELETE FROM CSP_MODEL_TEMPLATE WHERE Id = @Id"
    Private Const SQL_INSERT As String = "INSERT INTO CSP_MODEL_TEMPLATE (MODELTITLE, IDOBJECT, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TYPETEMPLATE, INCONTINUOUS, LANGUAGEUSED, USERTFTITLE) VALUES (@modeltitle, @idobject, @creele, @creepar, @modifiele, @modifiepar, @typetemplate, @incontinuous, @languageused, @usertftitle) SET  @Id = SCOPE_IDENTITY()"
    ''' <summary>
    ''' CREELE and CREEPAR are left out of the SET list, so an update never changes the creation
    ''' stamp written at insert.
    ''' </summary>
    Private Const SQL_UPDATE As String = "UPDATE CSP_MODEL_TEMPLATE SET MODELTITLE=@modeltitle, IDOBJECT=@idobject, MODIFIELE=@modifiele, MODIFIEPAR=@modifiepar, TYPETEMPLATE=@typetemplate, INCONTINUOUS=@incontinuous, LANGUAGEUSED=@languageused, USERTFTITLE=@usertftitle  WHERE Id=@id "
    ''' <summary>
    ''' Ends inside the ON clause with no WHERE, so callers append fragments starting with " and ".
    ''' Templates whose OBJET row is deleted (SUPPRIME not 'N') or missing never appear. The column
    ''' order must match the ordinals read in CreateModelFromDataReader.
    ''' </summary>
    Private Const SQL_SELECT As String = "SELECT CSP_MODEL_TEMPLATE.ID, CSP_MODEL_TEMPLATE.MODELTITLE, CSP_MODEL_TEMPLATE.IDOBJECT, CSP_MODEL_TEMPLATE.CREELE, CSP_MODEL_TEMPLATE.CREEPAR, CSP_MODEL_TEMPLATE.MODIFIELE, CSP_MODEL_TEMPLATE.MODIFIEPAR, CSP_MODEL_TEMPLATE.TYPETEMPLATE, CSP_MODEL_TEMPLATE.INCONTINUOUS, CSP_MODEL_TEMPLATE.LANGUAGEUSED, CSP_MODEL_TEMPLATE.USERTFTITLE, OBJET.TITRE FROM CSP_MODEL_TEMPLATE INNER JOIN OBJET ON CSP_MODEL_TEMPLATE.IDOBJECT = OBJET.ID AND OBJET.SUPPRIME = 'N' "
#End Region

#Region "Membres"
    ''' <summary>
    ''' Shared by all instances, so every DAL object logs through the same logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' CType throws InvalidCastException if the session's connection is not a
            ' SqlConnection.
            Return CType(Me.Session.Connection, SqlConnection)
        End Get
    End Property
#End Region

#Region " Interface IModelTemplateDAL "
    ''' <summary>
    ''' Returns True whenever no exception occurs, including when no row has this Id, because the
    ''' affected row count is not checked.
    ''' </summary>
    Public Function Delete(ByVal id As Long) As Boolean Implements IModelTemplateDAL.Delete
        Dim withEnclosingTransaction As Boolean
        Dim cmd As SqlCommand = Nothing

        ' withEnclosingTransaction is set only when this method opens the transaction. Only then
        ' does it commit or roll back, so a caller's open transaction stays under the caller's
        ' control.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            withEnclosingTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, id)
            cmd.ExecuteNonQuery()

            If withEnclosingTransaction Then
                Me.Session.CommitTransaction()
            End If
            Return True
        Catch ex As Exception
            ' When the transaction belongs to a caller, nothing is rolled back here; the caller
            ' receives the DALException and decides.
            If withEnclosingTransaction Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads one template by Id. It throws RecordInexistantException when no row matches, which
    ''' includes a template whose OBJET is deleted, because of the join filter. The initial New
    ''' ModelTemplate is never returned as an empty object: it is replaced or an exception is
    ''' thrown.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As ModelTemplate Implements IModelTemplateDAL.Get
        Dim obj As New ModelTemplate
        ' Same column list and join as SQL_SELECT, with a WHERE added; a change to the columns
        ' must be made in both places and in CreateModelFromDataReader.
        Dim strSQL As String = "SELECT CSP_MODEL_TEMPLATE.ID, CSP_MODEL_TEMPLATE.MODELTITLE, CSP_MODEL_TEMPLATE.IDOBJECT, CSP_MODEL_TEMPLATE.CREELE, CSP_MODEL_TEMPLATE.CREEPAR, CSP_MODEL_TEMPLATE.MODIFIELE, CSP_MODEL_TEMPLATE.MODIFIEPAR, CSP_MODEL_TEMPLATE.TYPETEMPLATE, CSP_MODEL_TEMPLATE.INCONTINUOUS, CSP_MODEL_TEMPLATE.LANGUAGEUSED, CSP_MODEL_TEMPLATE.USERTFTITLE, OBJET.TITRE FROM CSP_MODEL_TEMPLATE INNER JOIN OBJET ON CSP_MODEL_TEMPLATE.IDOBJECT = OBJET.ID AND OBJET.SUPPRIME = 'N' " & _
            " WHERE CSP_MODEL_TEMPLATE.Id = @id"

        Dim reader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = MSsqlCommun.CreateMssqlTextCommand(strSQL, Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            MSsqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)
            reader = cmd.ExecuteReader()

            If reader.Read() Then
                obj = CreateModelFromDataReader(reader)
            Else
                Throw New RecordInexistantException("There is no record in the data source that corresponds to Model ID #" & id)
            End If

        Catch objEx As RecordInexistantException
            ' These two specific catches must stay above the generic Exception catch; otherwise
            ' they would be wrapped in a new DALException.
            Throw 'on relance l'objet car celui ci est loggé au niveau manager
        Catch objEx As DALException
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", objEx)
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)
        Finally
            ' The reader is closed before the command is disposed; a reader that was already
            ' closed is skipped.
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return obj
    End Function

    ''' <summary>
    ''' loadAllChild has no effect; the result is the same as Get(id).
    ''' </summary>
    Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As ModelTemplate Implements IModelTemplateDAL.Get
        Return [Get](id)
    End Function

    ''' <summary>
    ''' This overload and the ones that follow all end in the three-argument GetAll with no search
    ''' text.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of ModelTemplate) Implements IModelTemplateDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of ModelTemplate) Implements IModelTemplateDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of ModelTemplate) Implements IModelTemplateDAL.GetAll
        Dim liste As New SortableBindingList(Of ModelTemplate)
        Dim reader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim whereClause As New StringBuilder
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            If idConvention > 0 Then
                ' The fragment is appended to the ON clause of an INNER JOIN, which filters rows
                ' the same way a WHERE condition would.
                whereClause.Append(" and ")
                whereClause.Append(" OBJET.idconvention = @idconv ")
                MssqlCommun.AddParamToCommand(cmd, "idconv", SqlDbType.BigInt, idConvention)
            End If

            If whereClause.Length > 0 Then
                cmd.CommandText &= whereClause.ToString

            End If

            reader = cmd.ExecuteReader

            While reader.Read()
                liste.Add(CreateModelFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return liste
    End Function

    ''' <summary>
    ''' loadAllChild and both search strings are ignored; only idConvention is passed on.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of ModelTemplate) Implements IModelTemplateDAL.GetAll

        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    ''' <summary>
    ''' Id = 0 means a new row and takes the INSERT branch; any other Id updates the row with that
    ''' Id. The same instance is returned, with its Id (on insert) and audit properties updated.
    ''' </summary>
    Public Function Save(ByVal model As ModelTemplate) As ModelTemplate Implements IModelTemplateDAL.Save
        Dim withEnclosingTransaction As Boolean
        Dim cmd As SqlCommand = Nothing

        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            withEnclosingTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            With model

                If .Id = 0 Then
                    ' ---------------
                    ' new object case
                    ' ---------------
                    cmd = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, Me.DataSourceConnection)
                    Me.Session.BindToTransaction(cmd)
                    MssqlCommun.AddParamToCommand(cmd, "modeltitle", SqlDbType.VarChar, .Title)
                    MssqlCommun.AddParamToCommand(cmd, "idobject", SqlDbType.BigInt, .IDObject)
                    ' Called before the audit values are read into parameters, so any values it
                    ' sets on the model are the ones written.
                    .ModifyDateCreeUserProperties()
                    MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                    MssqlCommun.AddParamToCommand(cmd, "CreePar", SqlDbType.VarChar, .CreerPar)
                    MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                    MssqlCommun.AddParamToCommand(cmd, "TypeTemplate", SqlDbType.Int, CInt(.TypeTemplate))
                    MssqlCommun.AddParamToCommand(cmd, "InContinuous", SqlDbType.Bit, .InContinuous)
                    MssqlCommun.AddParamToCommand(cmd, "languageused", SqlDbType.VarChar, .Language)
                    MssqlCommun.AddParamToCommand(cmd, "usertftitle", SqlDbType.Bit, .UseRtfTitle)
                    ' Added directly instead of through AddParamToCommand, because it must be
                    ' marked as Output to receive the value that SCOPE_IDENTITY() assigns to @Id.
                    Dim output As New SqlParameter("@Id", SqlDbType.BigInt)
                    output.Direction = ParameterDirection.Output
                    cmd.Parameters.Add(output)

                    cmd.ExecuteNonQuery()
                    ' output.Value is only filled after ExecuteNonQuery has run, so this
                    ' assignment must stay after it.
                    .Id = CLng(output.Value)

                Else
                    ' -------------------
                    ' persistent object case
                    ' -------------------
                    cmd = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, Me.DataSourceConnection)
                    Me.Session.BindToTransaction(cmd)
                    MssqlCommun.AddParamToCommand(cmd, "modeltitle", SqlDbType.VarChar, .Title)
                    MssqlCommun.AddParamToCommand(cmd, "idobject", SqlDbType.BigInt, .IDObject)
                    ' Only the modification stamp is refreshed on update; the creation fields keep
                    ' their stored values.
                    .ModifyDateModifUserProperties()
                    MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, .ModifiePar)
                    MssqlCommun.AddParamToCommand(cmd, "TypeTemplate", SqlDbType.Int, CInt(.TypeTemplate))
                    MssqlCommun.AddParamToCommand(cmd, "InContinuous", SqlDbType.Bit, .InContinuous)
                    MssqlCommun.AddParamToCommand(cmd, "languageused", SqlDbType.VarChar, .Language)
                    MssqlCommun.AddParamToCommand(cmd, "usertftitle", SqlDbType.Bit, .UseRtfTitle)
                    MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, .Id)
                    cmd.ExecuteNonQuery()


                End If
            End With

            ' Committed only when this call opened the transaction; inside a caller's transaction
            ' the rows stay uncommitted until the caller commits.
            If withEnclosingTransaction Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            If withEnclosingTransaction Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return model
    End Function

    Public Function GetAllByTypeTemplate(ByVal listTypeTemplate As List(Of TemplateTypeEnum), ByVal idConvention As Long) As SortableBindingList(Of ModelTemplate) Implements IModelTemplateDAL.GetAllByTypeTemplate
        Dim liste As New SortableBindingList(Of ModelTemplate)
        Dim reader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim whereClause As New StringBuilder
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT, Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            ' Each enum value is converted to Integer by the loop variable's type and written into
            ' the SQL text as a number, not as a parameter.
            For Each type As Integer In listTypeTemplate
                If whereClause.Length = 0 Then
                    whereClause.Append(" and CSP_MODEL_TEMPLATE.TYPETEMPLATE in(" & type.ToString)
                Else
                    whereClause.Append("," & type.ToString)
                End If
            Next
            ' The closing parenthesis is added only if the IN list was opened, which keeps an
            ' empty list from producing unbalanced SQL.
            If whereClause.Length > 0 Then
                whereClause.Append(")")
            End If
            whereClause.Append(" and OBJET.idconvention = @idconv")
            MssqlCommun.AddParamToCommand(cmd, "idconv", SqlDbType.BigInt, idConvention)

            ' After the line above, the builder is never empty, so this condition always holds.
            If whereClause.Length > 0 Then
                cmd.CommandText &= whereClause.ToString
            End If
            reader = cmd.ExecuteReader

            While reader.Read()
                liste.Add(CreateModelFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllByTypeTemplate'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllByTypeTemplate") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return liste
    End Function

    ''' <summary>
    ''' Declared Private but implements the interface member, so callers reach it only through
    ''' IModelTemplateDAL. Unlike Get, it does not join OBJET, so it returns True for a template
    ''' whose object is deleted.
    ''' </summary>
    Private Function ModelExists(ByVal id As Long) As Boolean Implements IModelTemplateDAL.ModelExists
        Dim cmd As SqlCommand = Nothing
        Dim strSQL As String = "select count(*) " & _
         "FROM CSP_MODEL_TEMPLATE where CSP_MODEL_TEMPLATE.Id = @id "


        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(strSQL, Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, id)
            ' COUNT(*) always returns exactly one row, so ExecuteScalar never yields Nothing here
            ' and CLng is safe to apply.
            Return CLng(cmd.ExecuteScalar()) > 0
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ModelExists'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "ModelExists") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' ID is an object id matched against IDOBJECT, not a template id. It returns True if any
    ''' template references that object, whatever the object's SUPPRIME flag.
    ''' </summary>
    Public Function IsUsedInModelTemplate(ByVal ID As Long) As Boolean Implements IModelTemplateDAL.IsUsedInModelTemplate
        Dim cmd As SqlCommand = Nothing

        Dim objReader As SqlDataReader = Nothing
        Dim bRet As Boolean = False
        Dim strSQL As String = "select top 1 IDOBJECT from CSP_MODEL_TEMPLATE where CSP_MODEL_TEMPLATE.IDOBJECT = @Id "


        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(strSQL, Me.DataSourceConnection)
            Me.Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, ID)

            ' TOP 1 together with SingleRow fetches at most one row, since only existence matters.
            objReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read Then

                bRet = True
            End If
            Return bRet

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'IsUsedInModelTemplate'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "IsUsedInModelTemplate") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

    End Function

#End Region

#Region "Méthodes privées"
    ''' <summary>
    ''' Reads columns by position in the order of SQL_SELECT. Columns 0 to 2 are read without a null
    ''' check, so a NULL title, id or object id would throw. For the other columns, a NULL value
    ''' leaves the property at its ModelTemplate default.
    ''' </summary>
    Private Function CreateModelFromDataReader(ByRef objReader As SqlDataReader) As ModelTemplate
        Dim monModele As New ModelTemplate

        With objReader
            monModele.Id = .GetInt64(0)
            monModele.Title = EncodeString(.GetString(1))
            monModele.IDObject = .GetInt64(2)

            If Not .IsDBNull(3) Then monModele.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then monModele.CreerPar = EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then monModele.ModifieLe = .GetDateTime(5)
            If Not .IsDBNull(6) Then monModele.ModifiePar = EncodeString(.GetString(6))

            ' Read with GetDecimal, which requires the column to be stored as decimal or numeric,
            ' even though Save sends the value as an Int parameter. The decimal is then converted
            ' to the enum.
            If Not .IsDBNull(7) Then monModele.TypeTemplate = CType(.GetDecimal(7), TemplateTypeEnum)
            If Not .IsDBNull(8) Then monModele.InContinuous = .GetBoolean(8)
            If Not .IsDBNull(9) Then monModele.Language = EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then monModele.UseRtfTitle = .GetBoolean(10)

            ' Column 11 is OBJET.TITRE, which comes from the join rather than from
            ' CSP_MODEL_TEMPLATE, so Save never writes it.
            If Not .IsDBNull(11) Then monModele.ObjectTitle = EncodeString(.GetString(11))



        End With
        Return monModele
    End Function


#End Region
End Class
End Namespace
