' Maps GED_MODEL_DOCUMENT rows to ModelDocument objects. Each row is joined to its OBJET row, so
' every read also brings back the object's TITRE and sees only models whose object has SUPPRIME =
' 'N'. Get and GetAll build the read commands and share CreateModelFromDataReader for row mapping.
' The overloads that take loadAllChild or search text delegate to the plain forms without using
' those arguments. Save chooses between insert and update from the model's Id and stamps audit
' fields on the model before writing them.
Imports System
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql

''' <summary>
''' Reads and writes GED_MODEL_DOCUMENT rows. Delete and Save open, commit and roll back their
''' own transaction only when the session is in NoTransaction; in any other state they run inside
''' the caller's transaction and leave the commit to the caller.
''' </summary>
Public Class MssqlModelDocumentDAL
    Inherits BaseDAL
    Implements IModelDocumentDAL

#Region "Constantes"

    ''' <summary>
    ''' {0} takes the method name, e.g. 'Save' or '[Get]', and the caught exception's message is
    ''' appended after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Shared m_logger As Logger = GALMEZA.Weldarex.AlroTo.Commun.LoggingManager.GetLogger()

#End Region

#Region " Private constants "


    Private Const SQL_DELETE As String = "DELETE FROM GED_MODEL_DOCUMENT WHERE Id = @Id"
    Private Const SQL_INSERT As String = "INSERT INTO GED_MODEL_DOCUMENT (MODELTITLE, IDOBJECT, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) VALUES (@modeltitle, @idobject, @creele, @creepar, @modifiele, @modifiepar) SET  @Id = SCOPE_IDENTITY()"
    ''' <summary>
    ''' CREELE and CREEPAR are absent from the SET list, so the creation stamp written on insert
    ''' survives every later save.
    ''' </summary>
    Private Const SQL_UPDATE As String = "UPDATE GED_MODEL_DOCUMENT SET MODELTITLE=@modeltitle, IDOBJECT=@idobject, MODIFIELE=@modifiele, MODIFIEPAR=@modifiepar WHERE Id=@id "
    ''' <summary>
    ''' The INNER JOIN with SUPPRIME = 'N' drops models whose object is marked deleted or has no
    ''' OBJET row. Columns 0 to 7 are the positions CreateModelFromDataReader reads, and Get repeats
    ''' the same list inline, so both must change together.
    ''' </summary>
    Private Const SQL_SELECT As String = "SELECT GED_MODEL_DOCUMENT.ID, GED_MODEL_DOCUMENT.MODELTITLE, GED_MODEL_DOCUMENT.IDOBJECT, GED_MODEL_DOCUMENT.CREELE, GED_MODEL_DOCUMENT.CREEPAR, GED_MODEL_DOCUMENT.MODIFIELE, GED_MODEL_DOCUMENT.MODIFIEPAR, OBJET.TITRE FROM GED_MODEL_DOCUMENT INNER JOIN OBJET ON GED_MODEL_DOCUMENT.IDOBJECT = OBJET.ID AND OBJET.SUPPRIME = 'N' "

#End Region

#Region " Private methods "

    ''' <summary>
    ''' DirectCast throws InvalidCastException when the session's connection is not a SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

#Region " Public methods "

    ''' <summary>
    ''' Returns True whenever the statement runs without error, including when no row has that id,
    ''' because the affected-row count is not checked. It never returns False; a failure surfaces as
    ''' DALException.
    ''' </summary>
    Public Function Delete(ByVal id As Long) As Boolean Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IModelDocumentDAL.Delete
        ' Despite its name, the flag records that this call opened the transaction, and it is set
        ' before any commit happens. The Catch relies on it so that only a transaction begun here
        ' is rolled back.
        Dim commitWasPerformed As Boolean
        Dim objCommand As SqlCommand = Nothing

        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            commitWasPerformed = True
            Session.BeginTransaction()
        End If

        Try

            objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_DELETE, DataSourceConnection)

            Session.BindToTransaction(objCommand)

            MssqlCommun.AddParamToCommand(objCommand, "Id", SqlDbType.BigInt, id)

            objCommand.ExecuteNonQuery()

            If commitWasPerformed Then
                Session.CommitTransaction()
            End If

            Delete = True

        Catch ex As Exception
            If commitWasPerformed Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'Delete'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Delete") & ex.Message, ex)
        Finally

            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Reads by position in the SQL_SELECT column order, and the reader must already be on a row.
    ''' ID, MODELTITLE and IDOBJECT have no null check, so a NULL there throws from GetInt64 or
    ''' GetString. Columns 3 to 7 are optional and leave their properties at defaults when NULL.
    ''' </summary>
    Private Function CreateModelFromDataReader(ByRef objReader As SqlDataReader) As ModelDocument

        Dim objModelDocument As New ModelDocument()

        With objReader
            objModelDocument.Id = .GetInt64(0)
            objModelDocument.Title = EncodeString(.GetString(1))
            objModelDocument.IDObject = .GetInt64(2)

            If Not .IsDBNull(3) Then
                objModelDocument.CreerLe = .GetDateTime(3)
            End If

            If Not .IsDBNull(4) Then
                objModelDocument.CreerPar = EncodeString(.GetString(4))
            End If

            If Not .IsDBNull(5) Then
                objModelDocument.ModifieLe = .GetDateTime(5)
            End If

            If Not .IsDBNull(6) Then
                objModelDocument.ModifiePar = EncodeString(.GetString(6))
            End If

            ' Column 7 is OBJET.TITRE from the join, not a GED_MODEL_DOCUMENT column.
            If Not .IsDBNull(7) Then
                objModelDocument.ObjectTitle = EncodeString(.GetString(7))
            End If

        End With

        Return objModelDocument
    End Function

    ''' <summary>
    ''' Returns the model or throws RecordInexistantException; the placeholder built on the first
    ''' line is never returned. Because the join requires SUPPRIME = 'N', a model whose OBJET is
    ''' marked deleted also counts as missing.
    ''' </summary>
    Public Function [Get](ByVal id As Long) As ModelDocument Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IModelDocumentDAL.Get
        Dim Results As New ModelDocument
        Dim sql As String = "SELECT GED_MODEL_DOCUMENT.ID, GED_MODEL_DOCUMENT.MODELTITLE, GED_MODEL_DOCUMENT.IDOBJECT, GED_MODEL_DOCUMENT.CREELE, GED_MODEL_DOCUMENT.CREEPAR, GED_MODEL_DOCUMENT.MODIFIELE, GED_MODEL_DOCUMENT.MODIFIEPAR, OBJET.TITRE FROM GED_MODEL_DOCUMENT INNER JOIN OBJET ON GED_MODEL_DOCUMENT.IDOBJECT = OBJET.ID AND OBJET.SUPPRIME = 'N' " _
                        & " WHERE GED_MODEL_DOCUMENT.Id = @id"

        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As SqlCommand = Nothing


        Try

            objCommand = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)

            Session.BindToTransaction(objCommand)

            MssqlCommun.AddParamToCommand(objCommand, "id", SqlDbType.BigInt, id)

            objReader = objCommand.ExecuteReader()

            If objReader.Read Then
                Results = CreateModelFromDataReader(objReader)
            Else
                ' Thrown inside the Try, so the first Catch rethrows it unchanged, neither logged
                ' nor wrapped.
                Throw New RecordInexistantException("There is no record in the data source that corresponds to Model ID #" & id)
            End If

        Catch ex As RecordInexistantException
            Throw

        Catch ex As DALException
            ' A DALException is logged and rethrown as-is rather than wrapped a second time.
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction '[Get]'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "[Get]") & ex.Message, ex)

        Finally

            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If

            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If

        End Try
        Return Results
    End Function

    ''' <summary>
    ''' loadAllChild is not used; this runs exactly the query of Get(id).
    ''' </summary>
    Public Function [Get](ByVal id As Long, ByVal loadAllChild As Boolean) As ModelDocument Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IModelDocumentDAL.Get
        Return [Get](id)
    End Function

    ''' <summary>
    ''' Same result as the three-argument GetAll with no search text.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long) As SortableBindingList(Of ModelDocument) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IModelDocumentDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    ''' <summary>
    ''' loadAllChild is not used; this delegates like the single-argument form.
    ''' </summary>
    Public Function GetAll(ByVal idConvention As Long, ByVal loadAllChild As Boolean) As SortableBindingList(Of ModelDocument) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IModelDocumentDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    ''' <summary>
    ''' typeSearch and textSearch take no part in the query; only idConvention filters. Nothing
    ''' matching gives an empty list, not Nothing. With no ORDER BY, rows come back in whatever
    ''' order the server returns them.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of ModelDocument) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IModelDocumentDAL.GetAll
        Dim Results As New SortableBindingList(Of ModelDocument)
        Dim objReader As SqlDataReader = Nothing
        Dim objCommand As SqlCommand = Nothing

        Try

            ' Every model of the convention linked to an OBJET row with SUPPRIME = 'N' is
            ' returned.
            objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_SELECT & " WHERE OBJET.IDCONVENTION = @idConvention", DataSourceConnection)

            Session.BindToTransaction(objCommand)

            MssqlCommun.AddParamToCommand(objCommand, "idConvention", SqlDbType.BigInt, idConvention)

            objReader = objCommand.ExecuteReader()

            While objReader.Read
                Results.Add(CreateModelFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)

        Finally

            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If

            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If

        End Try

        Return Results
    End Function

    ''' <summary>
    ''' Both search arguments and loadAllChild are ignored; only idConvention reaches the query.
    ''' </summary>
    Public Function GetAll(ByVal typeSearch As String, ByVal textSearch As String, ByVal loadAllChild As Boolean, ByVal idConvention As Long) As SortableBindingList(Of ModelDocument) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IModelDocumentDAL.GetAll
        Return GetAll(Nothing, Nothing, idConvention)
    End Function

    ''' <summary>
    ''' An Id of 0 marks a new model, which is inserted and receives its key from SCOPE_IDENTITY.
    ''' Any other Id updates the row with that Id, and an Id matching no row changes nothing without
    ''' error. The same instance is returned in both cases.
    ''' </summary>
    Public Function Save(ByVal model As ModelDocument) As ModelDocument Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IModelDocumentDAL.Save
        Dim commitWasPerformed As Boolean
        Dim objCommand As SqlCommand = Nothing
        If (Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            commitWasPerformed = True
            Session.BeginTransaction()
        End If

        Try

            With model
                If (.Id = 0) Then
                    objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_INSERT, DataSourceConnection)
                    Session.BindToTransaction(objCommand)

                    MssqlCommun.AddParamToCommand(objCommand, "modeltitle", SqlDbType.VarChar, .Title)
                    MssqlCommun.AddParamToCommand(objCommand, "idobject", SqlDbType.BigInt, .IDObject)

                    ' Called before the four audit parameters are added, so the parameters carry
                    ' the values it leaves on the model.
                    .ModifyDateCreeUserProperties()
                    MssqlCommun.AddParamToCommand(objCommand, "Creele", SqlDbType.DateTime, .CreerLe)
                    MssqlCommun.AddParamToCommand(objCommand, "CreePar", SqlDbType.VarChar, .CreerPar)
                    MssqlCommun.AddParamToCommand(objCommand, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    MssqlCommun.AddParamToCommand(objCommand, "ModifiePar", SqlDbType.VarChar, .ModifiePar)

                    Dim outputIdParam As New SqlParameter("@Id", SqlDbType.BigInt)
                    outputIdParam.Direction = ParameterDirection.Output
                    objCommand.Parameters.Add(outputIdParam)

                    objCommand.ExecuteNonQuery()
                    ' The output parameter holds the key only after ExecuteNonQuery returns, and
                    ' it is copied onto the caller's object.
                    .Id = CLng(outputIdParam.Value)
                Else

                    objCommand = MssqlCommun.CreateMssqlTextCommand(SQL_UPDATE, DataSourceConnection)
                    Session.BindToTransaction(objCommand)

                    MssqlCommun.AddParamToCommand(objCommand, "modeltitle", SqlDbType.VarChar, .Title)
                    MssqlCommun.AddParamToCommand(objCommand, "idobject", SqlDbType.BigInt, .IDObject)

                    ' Only the modification stamp is refreshed and written on update; the creation
                    ' stamp stays untouched.
                    .ModifyDateModifUserProperties()
                    MssqlCommun.AddParamToCommand(objCommand, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                    MssqlCommun.AddParamToCommand(objCommand, "ModifiePar", SqlDbType.VarChar, .ModifiePar)


                    MssqlCommun.AddParamToCommand(objCommand, "id", SqlDbType.BigInt, .Id)
                    objCommand.ExecuteNonQuery()
                End If

            End With

            ' A single commit point after both branches, so insert and update share the same
            ' transaction handling.
            If commitWasPerformed Then
                Session.CommitTransaction()
            End If


        Catch ex As Exception
            If commitWasPerformed Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)

        Finally

            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If

        End Try
        Return model
    End Function

#End Region

End Class
