' Reads, inserts and deletes extracted-file rows (FICHIEREXTRAIT) in Oracle through the session
' inherited from OracleObjetDAL, joining each row to OBJET so that only rows whose object has
' SUPPRIME = 'N' come back. Every fetch builds its command from the shared SQLFETCHFichierExtrait
' column list, binds it to the session's current transaction, and turns each row into a
' FichierExtrait through CreateFichierExtraitObjectFromDataReader, which also loads the linked
' Fichier to fill in the name, title and description. Any failure is logged and rethrown as a
' DALException whose text starts with ERRORMESSAGE. Only InsertFichierExtrait opens and ends a
' transaction itself, and only when none is already active.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.ComponentModel
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.Facade

Public Class OracleFichierExtraitDAL
    Inherits OracleObjetDAL
    Implements IFichierExtraitDAL

#Region " Member Variables "

    ''' <summary>
    ''' Format text for every DALException thrown here; {0} receives the method name, and the
    ''' original exception message is appended after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

#Region "SQL Commands"
    ''' <summary>
    ''' Column order ID, OBJETID, IDUSER must match the ordinals 0, 1 and 2 read in
    ''' CreateFichierExtraitObjectFromDataReader. The constant has no WHERE clause, so every caller
    ''' must append the OBJET.ID = FICHIEREXTRAIT.OBJETID predicate; without it each extract row
    ''' would pair with every OBJET row.
    ''' </summary>
    Private Const SQLFETCHFichierExtrait As String = "SELECT FICHIEREXTRAIT.ID, FICHIEREXTRAIT.OBJETID, FICHIEREXTRAIT.IDUSER FROM FICHIEREXTRAIT, OBJET"
    Private Const SQLInsertFichierExtrait As String = "INSERT INTO FICHIEREXTRAIT (OBJETID, IDUSER) VALUES(:objetID, :idUsager)"
    Private Const SQLDeleteFicherExtrait As String = "DELETE FICHIEREXTRAIT WHERE Id = :Id "

#End Region

    ''' <summary>
    ''' One logger shared by all instances, used to record each exception before it is wrapped.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " Constructors "

#End Region

#Region " Methods "

#Region " Methods ( Shared ) "

#End Region

#Region " Methods ( Implement IFichierExtraitDAL ) "

    ''' <summary>
    ''' Casts the session's connection to an OracleConnection; DirectCast throws
    ''' InvalidCastException if the session holds any other connection type.
    ''' </summary>
    Private ReadOnly Property ConnexionOracle() As OracleConnection
        Get
            Return DirectCast(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Retourne une liste de fichiers extraits
    ''' </summary>
    ''' <param name="user">id de l'usager qui possede les accee au fichier</param>
    ''' <returns>Une liste de fichier</returns>
    Public Function FetchFichierExtrait(ByVal user As String, ByVal fileList As String(), ByVal filePathList As String(), ByVal getAllInfos As Boolean) As SortableBindingList(Of FichierExtrait) Implements IFichierExtraitDAL.FetchFichierExtrait

        Dim FichierExtraits As New SortableBindingList(Of FichierExtrait)()
        Dim FichierExtraitCommand As New OracleCommand()
        Dim objReader As OracleDataReader = Nothing

        FichierExtraitCommand.CommandType = CommandType.Text
        FichierExtraitCommand.Connection = ConnexionOracle
        ' Attaches the command to the session's open transaction, if any, so the read sees
        ' uncommitted changes made earlier in that transaction.
        Session.BindToTransaction(FichierExtraitCommand)

        ' Filters on the user and keeps only rows whose linked object has SUPPRIME = 'N'.
        FichierExtraitCommand.CommandText = SQLFETCHFichierExtrait & " WHERE FICHIEREXTRAIT.IDUSER = :idUser" & " AND OBJET.ID = FICHIEREXTRAIT.OBJETID AND OBJET.SUPPRIME = 'N'"
        OracleCommon.AddParamToCommand(FichierExtraitCommand, "idUser", OracleDbType.Int64, user)
        Try
            objReader = FichierExtraitCommand.ExecuteReader()
            While objReader.Read()
                ' Each row also triggers a Fichier lookup on the same session while this reader is
                ' still open; fileList and filePathList are passed through to resolve NavigateUrl.
                FichierExtraits.Add(CreateFichierExtraitObjectFromDataReader(objReader, getAllInfos, fileList, filePathList))
            End While
        Catch ex As Exception
            m_logger.[Error]("Erreur fetchFichierExtrait", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "fetchFichierExtrait") + ex.Message, ex)
        Finally
            ' The reader is Nothing when ExecuteReader itself failed, so it is closed only if it
            ' was actually opened and is still open.
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If FichierExtraitCommand IsNot Nothing Then FichierExtraitCommand.Dispose()
        End Try

        ' An empty list, not Nothing, is returned when the user has no matching rows.
        Return FichierExtraits

    End Function

    ''' <summary>
    ''' Retourne un fichier extrait
    ''' </summary>
    ''' <param name="IdFichierExtrait">id du fichier extrait</param>
    ''' <returns>Le fichier extrait</returns>
    Public Function GetFichierExtraitById(ByVal IdFichierExtrait As Long, ByVal getAllInfos As Boolean) As FichierExtrait Implements IFichierExtraitDAL.GetFichierExtraitById

        Dim FichierExtrait As FichierExtrait = Nothing
        Dim FichierExtraitCommand As New OracleCommand()
        Dim objReader As OracleDataReader = Nothing

        FichierExtraitCommand.CommandType = CommandType.Text
        FichierExtraitCommand.Connection = ConnexionOracle
        Session.BindToTransaction(FichierExtraitCommand)

        ' Same join and SUPPRIME filter as the list query, but keyed on the extract's own ID.
        FichierExtraitCommand.CommandText = SQLFETCHFichierExtrait & " WHERE FICHIEREXTRAIT.ID = :id" & " AND OBJET.ID = FICHIEREXTRAIT.OBJETID  AND OBJET.SUPPRIME = 'N'"

        OracleCommon.AddParamToCommand(FichierExtraitCommand, "Id", OracleDbType.Int64, IdFichierExtrait)

        Try
            ' SingleRow limits the read to the first matching row.
            objReader = FichierExtraitCommand.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read() Then
                ' fileList and filePathList are Nothing here, so the matching loop in
                ' CreateFichierExtraitObjectFromDataReader only runs safely when getAllInfos is
                ' False.
                FichierExtrait = CreateFichierExtraitObjectFromDataReader(objReader, getAllInfos, Nothing, Nothing)
            End If
        Catch ex As Exception
            m_logger.[Error]("Erreur GetFichierExtraitById", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFichierExtraitById") + ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If FichierExtraitCommand IsNot Nothing Then FichierExtraitCommand.Dispose()
        End Try

        ' Returns Nothing when no row matches or the linked object does not have SUPPRIME = 'N'.
        Return FichierExtrait

    End Function

    ''' <summary>
    ''' Retourne un fichier extrait selon l'id de l'objet
    ''' </summary>
    ''' <param name="idObjet">id de l'objet a retourner</param>
    ''' <returns>Le fichier extrait</returns>
    Public Function GetFichierExtraitByObjetID(ByVal idObjet As Long) As FichierExtrait Implements IFichierExtraitDAL.GetFichierExtraitByObjetID

        Dim FichierExtrait As FichierExtrait = Nothing
        Dim FichierExtraitCommand As New OracleCommand()
        Dim objReader As OracleDataReader = Nothing

        FichierExtraitCommand.CommandType = CommandType.Text
        FichierExtraitCommand.Connection = ConnexionOracle
        Session.BindToTransaction(FichierExtraitCommand)

        ' Looks the row up by object ID; if several users have an extract of the same object,
        ' SingleRow keeps only the first one returned.
        FichierExtraitCommand.CommandText = SQLFETCHFichierExtrait & " WHERE FICHIEREXTRAIT.OBJETID = :id" & " AND OBJET.ID = FICHIEREXTRAIT.OBJETID AND OBJET.SUPPRIME = 'N'"

        OracleCommon.AddParamToCommand(FichierExtraitCommand, "Id", OracleDbType.Int64, idObjet)

        Try
            objReader = FichierExtraitCommand.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read() Then
                ' getAllInfos is always False here, so NavigateUrl stays unset and FileExists is
                ' always False.
                FichierExtrait = CreateFichierExtraitObjectFromDataReader(objReader, False, Nothing, Nothing)
            End If
        Catch ex As Exception
            m_logger.[Error]("Erreur GetFichierExtraitByObjetID", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFichierExtraitByObjetID") + ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If FichierExtraitCommand IsNot Nothing Then FichierExtraitCommand.Dispose()
        End Try

        Return FichierExtrait

    End Function

    ''' <summary>
    ''' Retourne un fichier extrait selon l'id de l'objet et l'id de l'usager
    ''' </summary>
    ''' <param name="idObjet">id de l'objet a retourner</param>
    ''' <returns>Le fichier extrait</returns>
    Public Function GetFichierExtraitByObjetIDAndIDUser(ByVal idObjet As Long, ByVal IdUser As Long) As FichierExtrait Implements IFichierExtraitDAL.GetFichierExtraitByObjetIDAndIDUser

        Dim FichierExtrait As FichierExtrait = Nothing
        Dim FichierExtraitCommand As New OracleCommand()
        Dim objReader As OracleDataReader = Nothing

        FichierExtraitCommand.CommandType = CommandType.Text
        FichierExtraitCommand.Connection = ConnexionOracle
        Session.BindToTransaction(FichierExtraitCommand)

        ' Adds the user filter so the result is the single extract of this object held by this
        ' user.
        FichierExtraitCommand.CommandText = SQLFETCHFichierExtrait & " WHERE FICHIEREXTRAIT.OBJETID = :id" & " AND FICHIEREXTRAIT.IDUSER = :IdUser" & " AND OBJET.ID = FICHIEREXTRAIT.OBJETID AND OBJET.SUPPRIME = 'N'"

        ' Parameters are added in the order :id then :IdUser, the same order the placeholders
        ' appear in the SQL text.
        OracleCommon.AddParamToCommand(FichierExtraitCommand, "Id", OracleDbType.Int64, idObjet)
        OracleCommon.AddParamToCommand(FichierExtraitCommand, "IdUser", OracleDbType.Int64, IdUser)

        Try
            objReader = FichierExtraitCommand.ExecuteReader(CommandBehavior.SingleRow)
            If objReader.Read() Then
                FichierExtrait = CreateFichierExtraitObjectFromDataReader(objReader, False, Nothing, Nothing)
            End If
        Catch ex As Exception
            m_logger.[Error]("Erreur GetFichierExtraitByObjetIDAndIDUser", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFichierExtraitByObjetIDAndIDUser") + ex.Message, ex)
        Finally
            If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If FichierExtraitCommand IsNot Nothing Then FichierExtraitCommand.Dispose()
        End Try

        Return FichierExtrait

    End Function

    ''' <summary>
    ''' Insere un fichier extrait dans la base de donnees.
    ''' </summary>
    ''' <param name="objFichierExtrait">Le FichierExtrait a inserer</param>
    ''' <returns>Le fichierExtrait insere</returns>
    Public Function InsertFichierExtrait(ByVal objFichierExtrait As FichierExtrait) As FichierExtrait Implements IFichierExtraitDAL.InsertFichierExtrait

        ' True only when this call opened the transaction, so it alone decides whether this method
        ' commits or rolls back.
        Dim canCommitNewTransaction As Boolean
        Dim FichierExtraitCommand As OracleCommand = Nothing

        ' When the caller already holds a transaction, the insert joins it and committing is left
        ' to that caller.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            canCommitNewTransaction = True
            Session.BeginTransaction()
        End If

        Try
            FichierExtraitCommand = New OracleCommand()
            FichierExtraitCommand.CommandType = CommandType.Text
            FichierExtraitCommand.Connection = ConnexionOracle
            Session.BindToTransaction(FichierExtraitCommand)

            FichierExtraitCommand.CommandText = SQLInsertFichierExtrait
            With objFichierExtrait
                OracleCommon.AddParamToCommand(FichierExtraitCommand, "objetID", OracleDbType.Int64, .ObjetID)
                OracleCommon.AddParamToCommand(FichierExtraitCommand, "idUser", OracleDbType.Int64, .IdUser)
            End With

            ' The insert runs without reading back the generated ID, so objFichierExtrait.ID is
            ' not updated.
            FichierExtraitCommand.ExecuteNonQuery()
            If canCommitNewTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' A transaction owned by the caller is not rolled back here; the DALException reaches
            ' the caller, who decides.
            If canCommitNewTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertFichierExtrait'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertFichierExtrait") + ex.Message, ex)
        Finally
            If FichierExtraitCommand IsNot Nothing Then FichierExtraitCommand.Dispose()
        End Try

        ' Returns the same instance that was passed in, with no fields changed.
        Return objFichierExtrait

    End Function
    ''' <summary>
    ''' Deleter un fichier extrait existant
    ''' </summary>
    ''' <param name="fileExtractId">Id du fichier extrait à supprimer</param>
    Public Sub DeleteFichierExtrait(ByVal fileExtractId As Long) Implements IFichierExtraitDAL.DeleteFichierExtrait
        Dim fichierExtraitCommand As OracleCommand

        fichierExtraitCommand = New OracleCommand()

        Try
            fichierExtraitCommand.CommandType = CommandType.Text
            fichierExtraitCommand.Connection = ConnexionOracle
            Session.BindToTransaction(fichierExtraitCommand)

            fichierExtraitCommand.CommandText = SQLDeleteFicherExtrait

            OracleCommon.AddParamToCommand(fichierExtraitCommand, "Id", OracleDbType.Int64, fileExtractId)

            fichierExtraitCommand.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.[Error]("Erreur DeleteFichierExtrait", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteFichierExtrait") + ex.Message, ex)
        Finally
            If fichierExtraitCommand IsNot Nothing Then fichierExtraitCommand.Dispose()
        End Try

    End Sub

#End Region ' Methods ( Implement IFichierExtraitDAL ) 

#Region "Fonctions Private"
    ''' <summary>
    ''' Create the fichierExtrait object and sets all it's data
    ''' </summary>
    ''' <param name="objReader">The SQL reader</param>
    ''' <returns>A populated fichierExtrait object.</returns>
    Private Function CreateFichierExtraitObjectFromDataReader(ByRef objReader As OracleDataReader, ByVal getAllInfos As Boolean, ByVal fileList As [String](), ByVal filePathList As [String]()) As FichierExtrait

        ' Builds one FichierExtrait from the reader's current row and the linked Fichier. Example:
        ' fileList = {"a.pdf", "b.doc"}, filePathList = {"/x/a", "/x/b"}, current version named
        ' "b.doc": the match is found at i = 1, NavigateUrl becomes "/x/b" and FileExists becomes
        ' True.
        Dim fichierExtrait As New FichierExtrait
        Dim objFichier As Fichier
        Dim found As Boolean = False
        With objReader
            fichierExtrait.ID = .GetInt64(0)
            fichierExtrait.ObjetID = .GetInt64(1)
            ' IDUSER may be NULL; IdUser then keeps the FichierExtrait default.
            If Not (.IsDBNull(2)) Then fichierExtrait.IdUser = .GetInt64(2)

            ' One extra lookup per row, made on the same session as the query.
            objFichier = Fichier.GetFichier(fichierExtrait.ObjetID, Session)

            ' If the linked Fichier is not found, the name, title and description stay unset and
            ' FileExists stays False.
            If objFichier IsNot Nothing Then
                If (getAllInfos) Then
                    ' fileList and filePathList are parallel arrays: the path at index i belongs
                    ' to the name at index i, so filePathList must be at least as long as the
                    ' matched index.
                    For i As Integer = 0 To fileList.Count - 1 Step 1
                        ' Compares with case-sensitive string equality, so "A.pdf" does not match
                        ' "a.pdf"; the first match wins.
                        If fileList(i).ToString = objFichier.VersionCourrante.NomFichier Then
                            found = True
                            fichierExtrait.NavigateUrl = filePathList(i).ToString
                            Exit For
                        End If
                    Next
                End If

                fichierExtrait.FileName = objFichier.VersionCourrante.NomFichier
                fichierExtrait.FileTitle = objFichier.Titre
                ' An empty description falls back to the title, so FileDescription is filled in
                ' whenever a title exists.
                If objFichier.Description = String.Empty Then
                    fichierExtrait.FileDescription = objFichier.Titre
                Else
                    fichierExtrait.FileDescription = objFichier.Description
                End If
            End If
            ' False when getAllInfos is False, when no Fichier was found, or when no name in
            ' fileList matched.
            fichierExtrait.FileExists = found
        End With
        Return fichierExtrait
    End Function

#End Region

#End Region
End Class
