' Reads, inserts and deletes rows of FICHIEREXTRAIT in SQL Server, where each row links an OBJET
' to a user. Every read joins OBJET and skips objects whose SUPPRIME is not 'N', then passes each
' row to CreateFichierExtraitObjectFromDataReader. That method loads the Fichier for the object id
' and copies its current file name, title and description, and can also fill a navigate URL by
' matching the name against two parallel lists. All commands use the session's connection and are
' bound to its current transaction, and only the insert opens and commits a transaction of its
' own, and only when none is active.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Data.SqlClient

Public Class MssqlFichierExtraitDAL
    Inherits MssqlObjetDAL
    Implements IFichierExtraitDAL

    ''' <summary>
    ''' {0} receives the calling method's name and the caught exception's message is appended after
    ''' the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The comma join has no condition of its own, so every caller appends a WHERE that ties
    ''' OBJET.ID to FICHIEREXTRAIT.OBJETID. The mapper reads the three columns by position 0, 1 and
    ''' 2, so their order here must not change.
    ''' </summary>
    Private Const SQLFETCHFicherExtrait As String = "SELECT FICHIEREXTRAIT.ID, FICHIEREXTRAIT.OBJETID, FICHIEREXTRAIT.IDUSER FROM FICHIEREXTRAIT, OBJET"
    Private Const SQLInsertFicherExtrait As String = "INSERT INTO FICHIEREXTRAIT (OBJETID, IDUSER) VALUES (@objetID, @idUser) SET @Id = SCOPE_IDENTITY()"
    Private Const SQLDeleteFicherExtrait As String = "DELETE FICHIEREXTRAIT WHERE Id = @Id "
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    Public Sub New()

    End Sub

    ''' <summary>
    ''' CType raises InvalidCastException if the session holds a connection that is not a
    ''' SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(MyBase.Session.Connection, SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty list, not Nothing, when the user has no rows. When getAllInfos is True,
    ''' fileList and filePathList are read index by index in the mapper, so they must be non-null
    ''' and at least as long as each other.
    ''' </summary>
    Public Function FetchFichierExtrait(user As String, fileList() As String, filePathList() As String, getAllInfos As Boolean) As SortableBindingList(Of FichierExtrait) Implements IFichierExtraitDAL.FetchFichierExtrait

        ' On retourne le(s) fichier(s) extraits d'un user donné
        Dim result As New SortableBindingList(Of FichierExtrait)
        Dim cmd As SqlCommand = Nothing
        Dim dr As SqlDataReader = Nothing
        cmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHFicherExtrait & " WHERE FICHIEREXTRAIT.IDUSER = @idUser AND OBJET.ID = FICHIEREXTRAIT.OBJETID AND OBJET.SUPPRIME = 'N'", DataSourceConnection)
        MyBase.Session.BindToTransaction(cmd)
        MssqlCommun.AddParamToCommand(cmd, "idUser", SqlDbType.BigInt, user)

        Try
            dr = cmd.ExecuteReader()
            While dr.Read()
                result.Add(CreateFichierExtraitObjectFromDataReader(dr, getAllInfos, fileList, filePathList))
            End While

        Catch e As Exception
            m_logger.Error("Erreur FetchFichierExtrait", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchFichierExtrait") & e.Message, e)
        Finally
            ' Both the command and the reader are released here whether the read succeeded or
            ' threw.
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Returns Nothing when no row has this id or when its object is marked deleted.
    ''' </summary>
    Public Function GetFichierExtraitById(IdFichierExtrait As Long, getAllInfos As Boolean) As FichierExtrait Implements IFichierExtraitDAL.GetFichierExtraitById

        Dim result As FichierExtrait = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim dr As SqlDataReader = Nothing

        cmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHFicherExtrait & " WHERE FICHIEREXTRAIT.ID = @Id AND OBJET.ID = FICHIEREXTRAIT.OBJETID  AND OBJET.SUPPRIME = 'N'", DataSourceConnection)
        MyBase.Session.BindToTransaction(cmd)
        MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, IdFichierExtrait)
        Try
            ' SingleRow lets the provider stop after the first row, and only that row is mapped.
            dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dr.Read() Then
                result = CreateFichierExtraitObjectFromDataReader(dr, getAllInfos, Nothing, Nothing)
            End If

        Catch e As Exception
            m_logger.Error("Erreur GetFichierExtraitById", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFichierExtraitById") & e.Message, e)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Has no user filter and no ORDER BY, so if several users have rows for the same object,
    ''' whichever row the server returns first is used. Since getAllInfos is False, NavigateUrl is
    ''' never set here.
    ''' </summary>
    Public Function GetFichierExtraitByObjetID(idObjet As Long) As FichierExtrait Implements IFichierExtraitDAL.GetFichierExtraitByObjetID

        Dim result As FichierExtrait = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim dr As SqlDataReader = Nothing
        cmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHFicherExtrait & " WHERE FICHIEREXTRAIT.OBJETID = @Id AND OBJET.ID = FICHIEREXTRAIT.OBJETID AND OBJET.SUPPRIME = 'N'", DataSourceConnection)
        MyBase.Session.BindToTransaction(cmd)
        MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, idObjet)
        Try
            dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dr.Read() Then
                result = CreateFichierExtraitObjectFromDataReader(dr, False, Nothing, Nothing)
            End If

        Catch e As Exception
            m_logger.Error("Erreur GetFichierExtraitByObjetID", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFichierExtraitByObjetID") & e.Message, e)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Like GetFichierExtraitByObjetID, but also narrows the match to one user.
    ''' </summary>
    Public Function GetFichierExtraitByObjetIDAndIDUser(idObjet As Long, IdUser As Long) As FichierExtrait Implements IFichierExtraitDAL.GetFichierExtraitByObjetIDAndIDUser

        Dim result As FichierExtrait = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim dr As SqlDataReader = Nothing
        cmd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHFicherExtrait & " WHERE FICHIEREXTRAIT.OBJETID = @Id AND FICHIEREXTRAIT.IDUSER = @IdUser" & " AND OBJET.ID = FICHIEREXTRAIT.OBJETID AND OBJET.SUPPRIME = 'N'", DataSourceConnection)
        MyBase.Session.BindToTransaction(cmd)
        MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, idObjet)
        MssqlCommun.AddParamToCommand(cmd, "IdUser", SqlDbType.BigInt, IdUser)
        Try
            dr = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dr.Read() Then
                result = CreateFichierExtraitObjectFromDataReader(dr, False, Nothing, Nothing)
            End If

        Catch e As Exception
            m_logger.Error("Erreur GetFichierExtraitByObjetIDAndIDUser", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFichierExtraitByObjetIDAndIDUser") & e.Message, e)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Traitement is True only when this call opened the transaction, and only then does it commit
    ''' or roll back. Otherwise the caller's transaction decides the outcome.
    ''' </summary>
    Public Function InsertFichierExtrait(objFichierExtrait As FichierExtrait) As FichierExtrait Implements IFichierExtraitDAL.InsertFichierExtrait
        Dim cmd As SqlCommand = Nothing
        Dim Traitement As Boolean
        If (MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            Traitement = True
            MyBase.Session.BeginTransaction()
        End If
        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQLInsertFicherExtrait, DataSourceConnection)
            MyBase.Session.BindToTransaction(cmd)
            Dim id As SqlParameter
            With objFichierExtrait
                MssqlCommun.AddParamToCommand(cmd, "objetID", SqlDbType.BigInt, .ObjetID)
                MssqlCommun.AddParamToCommand(cmd, "idUser", SqlDbType.BigInt, .IdUser)
            End With
            id = New SqlParameter("@Id", SqlDbType.BigInt)
            id.Direction = ParameterDirection.Output
            cmd.Parameters.Add(id)
            cmd.ExecuteNonQuery()
            ' The output parameter is already filled by ExecuteNonQuery, so committing before
            ' reading id.Value loses nothing.
            If Traitement Then MyBase.Session.CommitTransaction()

            ' The new identity is written into the object passed in, and that same instance is
            ' returned.
            objFichierExtrait.ID = CLng(id.Value)

        Catch e As Exception
            ' Only a transaction this call began is rolled back. An outer transaction stays open
            ' for its owner, who receives the wrapped DALException.
            If Traitement Then MyBase.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertFichierExtrait'", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertFichierExtrait") & e.Message, e)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
        Return objFichierExtrait

    End Function

    ''' <summary>
    ''' Opens no transaction of its own. An id that matches no row deletes nothing and raises no
    ''' error.
    ''' </summary>
    Public Sub DeleteFichierExtrait(fileExtractId As Long) Implements IFichierExtraitDAL.DeleteFichierExtrait
        Dim cmd As SqlCommand = Nothing

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQLDeleteFicherExtrait, DataSourceConnection)
            MyBase.Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "Id", SqlDbType.BigInt, fileExtractId)
            cmd.ExecuteNonQuery()

        Catch e As Exception
            m_logger.Error("Erreur DeleteFichierExtrait", e)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteFichierExtrait") & e.Message, e)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' IdUser keeps its default when column 2 is NULL. Each row triggers its own Fichier.GetFichier
    ''' lookup through the same session. If no Fichier is found, only the three ids are set and
    ''' FileExists stays False.
    ''' </summary>
    Private Function CreateFichierExtraitObjectFromDataReader(ByRef objReader As SqlDataReader, getAllInfos As Boolean, fileList() As String, filePathList() As String) As FichierExtrait

        Dim objResult As New FichierExtrait
        With objReader
            objResult.ID = .GetInt64(0)
            objResult.ObjetID = .GetInt64(1)
            If Not .IsDBNull(2) Then
                objResult.IdUser = .GetInt64(2)
            End If
        End With
        Dim objFichier As Fichier = Fichier.GetFichier(objResult.ObjetID, MyBase.Session)
        Dim bExist As Boolean = False

        If objFichier IsNot Nothing Then
            If getAllInfos Then
                ' The first exact name match wins. For example, fileList = {"a.pdf","b.pdf"},
                ' filePathList = {"/x/a","/x/b"} and a current name of "b.pdf" stop at i = 1,
                ' giving NavigateUrl "/x/b" and FileExists True.
                For i As Integer = 0 To fileList.Count - 1
                    If fileList(i).ToString() = objFichier.VersionCourrante.NomFichier Then
                        bExist = True
                        objResult.NavigateUrl = filePathList(i).ToString()
                        Exit For
                    End If
                Next
            End If
            objResult.FileName = objFichier.VersionCourrante.NomFichier
            objResult.FileTitle = objFichier.Titre
            ' In VB a Nothing string equals String.Empty, so a missing description also falls back
            ' to the title.
            If objFichier.description = String.Empty Then
                objResult.FileDescription = objFichier.Titre
            Else
                objResult.FileDescription = objFichier.description
            End If
        End If
        ' Stays False when getAllInfos is False, when no Fichier was found, or when no name in
        ' fileList matched.
        objResult.FileExists = bExist

        Return objResult

    End Function

End Class
