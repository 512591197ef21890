' Reads and writes rows of the OBJET_REF table, where each row links a source object (ID_OBJET1)
' to a target object (ID_OBJET2) and carries a type, a diary flag and an optional rank. Every
' method builds a text command on the connection of the inherited session and binds it to that
' session's transaction. The writing methods open and commit their own transaction only when the
' session has none, so a caller that already began one keeps control of commit and rollback. All
' reads go through CreateObjetRefFromDataReader, which depends on the column order of the SELECT
' lists. Failures are logged and rethrown as DALException with the original exception attached.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlObjetRefDAL
    Inherits MssqlObjetDAL
    Implements IObjetRefDAL

    ''' <summary>
    ''' The {0} slot receives the method name, and each catch block appends the inner exception's
    ''' message after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' The column order ID_OBJET1, ID_OBJET2, TYPEREF, INCLUDEINDIARY, RANK is the order
    ''' CreateObjetRefFromDataReader reads by ordinal; the fetch methods repeat this same list
    ''' inline, and any change to one list must keep the ordinals 0 to 4 aligned.
    ''' </summary>
    Private Const SQLFETCHObjetRef As String = "SELECT ID_OBJET1, ID_OBJET2, TYPEREF, INCLUDEINDIARY, RANK FROM OBJET_REF"
    Private Const SQLInsertObjetRef As String = "INSERT INTO OBJET_REF (ID_OBJET1, ID_OBJET2, TYPEREF, INCLUDEINDIARY, RANK) VALUES(@id_Objet1, @id_Objet2, @typeRef, @includeindiary, @rank)"
    ''' <summary>
    ''' Shared by every instance, so all log entries from this class go through one logger.
    ''' </summary>
    Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = GALMEZA.Weldarex.AlroTo.Commun.LoggingManager.GetLogger()

    Private ReadOnly Property DataSourceConnection As System.Data.SqlClient.SqlConnection
        Get
            ' The session holds a general connection; CType throws InvalidCastException if it is
            ' not a SqlConnection, so this class only works with SQL Server sessions.
            Return CType(MyBase.Session.Connection, System.Data.SqlClient.SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Efface toutes les références relatives à un objet, que cet objet soit source ou destination de l'objet
    ''' </summary>
    ''' <param name="IdObjet">Identifiant de l'objet à effacer</param>
    Public Sub DeleteObjetRef(ByVal IdObjet As Long) Implements IObjetRefDAL.DeleteObjetRef
        Dim bMustCommit As Boolean
        Dim cmd As System.Data.SqlClient.SqlCommand = Nothing


        ' Only a call that finds no open transaction owns one; when a transaction already exists,
        ' commit and rollback are left to whoever started it, so this delete becomes part of the
        ' larger unit of work.
        If MyBase.Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bMustCommit = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            ' Matching on either column removes the object's links in both directions: for IdObjet
            ' = 7, rows (7,3) and (3,7) are both deleted. If no row matches, nothing is deleted
            ' and no error is raised.
            cmd = MssqlCommun.CreateMssqlTextCommand("DELETE OBJET_REF WHERE Id_Objet1 = @ID OR Id_Objet2 = @ID", Me.DataSourceConnection)
            MyBase.Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "ID", System.Data.SqlDbType.BigInt, IdObjet)
            cmd.ExecuteNonQuery()

            If bMustCommit Then MyBase.Session.CommitTransaction()
        Catch ex As System.Exception
            ' Rollback happens only for a transaction opened here; an outer transaction stays open
            ' and the caller sees the DALException instead.
            If bMustCommit Then MyBase.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteObjetRef'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteObjetRef") & ex.Message, ex)
        Finally
            ' Runs on success and failure alike, after the commit or rollback above.
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Efface la référence aux objets passés en paramètres 
    ''' </summary>
    ''' <param name="IdObjet1">ID de l'objet référent</param>
    ''' <param name="IdObjet2">ID de l'objet référencé</param>
    Public Sub DeleteObjetRef(ByVal IdObjet1 As Long, ByVal IdObjet2 As Long) Implements IObjetRefDAL.DeleteObjetRef
        Dim bMustCommit As Boolean
        Dim cmd As System.Data.SqlClient.SqlCommand = Nothing


        If MyBase.Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bMustCommit = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            ' Only the single direction IdObjet1 → IdObjet2 is removed; a reverse row (IdObjet2,
            ' IdObjet1) is left in place.
            cmd = MssqlCommun.CreateMssqlTextCommand("DELETE OBJET_REF WHERE Id_Objet1 = @ID1 And Id_objet2 = @ID2", Me.DataSourceConnection)
            MyBase.Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "ID1", System.Data.SqlDbType.BigInt, IdObjet1)
            MssqlCommun.AddParamToCommand(cmd, "ID2", System.Data.SqlDbType.BigInt, IdObjet2)

            cmd.ExecuteNonQuery()

            If bMustCommit Then MyBase.Session.CommitTransaction()
        Catch ex As System.Exception
            ' Same ownership rule as the single-id overload: only a transaction begun by this call
            ' is rolled back.
            If bMustCommit Then MyBase.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteObjetRef'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteObjetRef") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' récupère la liste des objets dont l'objet passé en paramètre est la source de la références 
    ''' </summary>
    ''' <param name="IdObjet">ID de l'objet recherché </param>
    ''' <returns>la liste des objets </returns>
    Public Function FetchObjetRefObjet1List(ByVal IdObjet As Long) As ObjetRefList Implements IObjetRefDAL.FetchObjetRefObjet1List
        Dim list As New ObjetRefList()
        Dim sSql As String
        Dim cmd As System.Data.SqlClient.SqlCommand = Nothing
        Dim drReader As System.Data.SqlClient.SqlDataReader = Nothing

        ' Filters on the source column, so the returned links are those where IdObjet is the
        ' referring object. An id with no links yields an empty list, not Nothing.
        sSql = "SELECT ID_OBJET1, ID_OBJET2, TYPEREF, INCLUDEINDIARY, RANK FROM OBJET_REF WHERE ID_OBJET1 = @ID"

        cmd = MssqlCommun.CreateMssqlTextCommand(sSql, Me.DataSourceConnection)
        ' Command creation and parameter binding sit before the Try, so only errors from executing
        ' and reading are logged and wrapped in DALException.
        MyBase.Session.BindToTransaction(cmd)

        MssqlCommun.AddParamToCommand(cmd, "ID", System.Data.SqlDbType.BigInt, IdObjet)

        Try
            drReader = cmd.ExecuteReader()
            While drReader.Read()
                list.Add(Me.CreateObjetRefFromDataReader(drReader))
            End While
        Catch ex As System.Exception
            m_logger.Error("Erreur FetchObjet1RefList", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchObjetRefObjet1List") & ex.Message, ex)
        Finally
            ' The reader is closed and disposed only when it was opened and is still open; the
            ' command is disposed in every case.
            If drReader IsNot Nothing AndAlso Not drReader.IsClosed Then
                drReader.Close()
                drReader.Dispose()
            End If
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        Return list
    End Function
    ''' <summary>
    ''' Récupère la liste des objets dont l'objet passé en paramètre est le destination de la références
    ''' </summary>
    ''' <param name="IdObjet">Id de l'objet référencé</param>
    ''' <returns>la liste des objets</returns>
    Public Function FetchObjetRefObjet2List(ByVal IdObjet As Long) As ObjetRefList Implements IObjetRefDAL.FetchObjetRefObjet2List
        Dim list As New ObjetRefList()
        Dim sSql As String
        Dim cmd As System.Data.SqlClient.SqlCommand = Nothing
        Dim drReader As System.Data.SqlClient.SqlDataReader = Nothing

        ' Mirror of FetchObjetRefObjet1List: it filters on the target column, so the list holds
        ' the links pointing at IdObjet.
        sSql = "SELECT ID_OBJET1, ID_OBJET2, TYPEREF, INCLUDEINDIARY, RANK FROM OBJET_REF WHERE ID_OBJET2 = @ID"

        cmd = MssqlCommun.CreateMssqlTextCommand(sSql, Me.DataSourceConnection)
        MyBase.Session.BindToTransaction(cmd)

        MssqlCommun.AddParamToCommand(cmd, "ID", System.Data.SqlDbType.BigInt, IdObjet)

        Try
            drReader = cmd.ExecuteReader()

            While drReader.Read()
                list.Add(Me.CreateObjetRefFromDataReader(drReader))
            End While
        Catch ex As System.Exception
            m_logger.Error("Erreur FetchObjetRef2List", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchObjetRefObjet2List") & ex.Message, ex)
        Finally
            If drReader IsNot Nothing AndAlso Not drReader.IsClosed Then
                drReader.Close()
                drReader.Dispose()
            End If
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        Return list
    End Function
    ''' <summary>
    ''' Récupère un objet ref VO
    ''' </summary>
    ''' <param name="IdObjet1">Objet source de la référence</param>
    ''' <param name="IdObjet2">Objet destination de la référence</param>
    ''' <returns>L'objet Objetref</returns>
    Public Function FetchObjetRef(ByVal IdObjet1 As Long, ByVal IdObjet2 As Long) As ObjetRef Implements IObjetRefDAL.FetchObjetRef
        Dim retObjet As ObjetRef = Nothing
        Dim sSql As String
        Dim cmd As System.Data.SqlClient.SqlCommand = Nothing
        Dim drReader As System.Data.SqlClient.SqlDataReader = Nothing

        sSql = "SELECT ID_OBJET1, ID_OBJET2, TYPEREF, INCLUDEINDIARY, RANK FROM OBJET_REF WHERE ID_OBJET1 = @IDOBJET1 AND ID_OBJET2 = @IDOBJET2"

        cmd = MssqlCommun.CreateMssqlTextCommand(sSql, Me.DataSourceConnection)
        MyBase.Session.BindToTransaction(cmd)

        MssqlCommun.AddParamToCommand(cmd, "IDOBJET1", System.Data.SqlDbType.BigInt, IdObjet1)
        MssqlCommun.AddParamToCommand(cmd, "IDOBJET2", System.Data.SqlDbType.BigInt, IdObjet2)

        Try
            drReader = cmd.ExecuteReader()
            ' At most one row is read. When no link exists for the pair, retObjet stays Nothing
            ' and the caller receives Nothing rather than an exception.
            If drReader.Read() Then
                retObjet = Me.CreateObjetRefFromDataReader(drReader)
            End If
        Catch ex As System.Exception
            m_logger.Error("Erreur FetchObjetRef", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchObjetRef") & ex.Message, ex)
        Finally
            If drReader IsNot Nothing AndAlso Not drReader.IsClosed Then
                drReader.Close()
                drReader.Dispose()
            End If
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        Return retObjet
    End Function
    ''' <summary>
    ''' Récupère la liste des objets ayant été cités comme références, dans un sens ou un autre. 
    ''' </summary>
    ''' <param name="IdObjet">ID de l'objet à rechercher</param>
    ''' <returns>Liste des objets référencés ou référencés par</returns>
    Public Function FetchObjetRefBiDirection(ByVal IdObjet As Long, ByVal typeRef As Integer) As ObjetRefList Implements IObjetRefDAL.FetchObjetRefBiDirection
        Dim list As New ObjetRefList
        Dim sSql As String
        Dim cmd As System.Data.SqlClient.SqlCommand = Nothing
        Dim drReader As System.Data.SqlClient.SqlDataReader = Nothing

        ' The OR is wrapped in parentheses so that the optional TYPEREF clause appended below
        ' applies to both directions and not only to ID_OBJET2.
        sSql = "SELECT ID_OBJET1, ID_OBJET2, TYPEREF, INCLUDEINDIARY, RANK FROM OBJET_REF WHERE (ID_OBJET1 = @IDOBJET OR ID_OBJET2 = @IDOBJET)"

        cmd = MssqlCommun.CreateMssqlTextCommand(sSql, Me.DataSourceConnection)
        MyBase.Session.BindToTransaction(cmd)

        MssqlCommun.AddParamToCommand(cmd, "IDOBJET", System.Data.SqlDbType.BigInt, IdObjet)

        ' A typeRef of -1 means no type filter. For example, (IdObjet=5, typeRef=-1) returns every
        ' link touching 5, while (5, 2) returns only those with TYPEREF = 2.
        If typeRef <> -1 Then
            ' The text is extended after the command is created, which works because ExecuteReader
            ' reads CommandText only when it runs.
            cmd.CommandText &= " AND TYPEREF = @TYPEREF"
            MssqlCommun.AddParamToCommand(cmd, "TYPEREF", System.Data.SqlDbType.Int, typeRef)
        End If

        Try
            drReader = cmd.ExecuteReader()

            While drReader.Read()
                list.Add(CreateObjetRefFromDataReader(drReader))
            End While
        Catch ex As System.Exception
            m_logger.Error("Erreur FetchObjetRefBiDirection", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "FetchObjetRefBiDirection") & ex.Message, ex)
        Finally
            If drReader IsNot Nothing AndAlso Not drReader.IsClosed Then
                drReader.Close()
                drReader.Dispose()
            End If
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        Return list
    End Function
    ''' <summary>
    ''' Insertion d'un objet ref dans la base
    ''' </summary>
    ''' <param name="newObjetRef">Objet ref à inserer</param>
    Public Sub InsertObjetRef(ByVal newObjetRef As ObjetRef) Implements IObjetRefDAL.InsertObjetRef
        Dim bMustCommit As Boolean
        Dim cmd As System.Data.SqlClient.SqlCommand = Nothing

        ' As in the delete methods, a transaction is started and later committed here only when
        ' none is already open on the session.
        If MyBase.Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bMustCommit = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            cmd = MssqlCommun.CreateMssqlTextCommand(SQLInsertObjetRef, Me.DataSourceConnection)
            MyBase.Session.BindToTransaction(cmd)


            With newObjetRef
                MssqlCommun.AddParamToCommand(cmd, "id_Objet1", System.Data.SqlDbType.BigInt, .IdObjet1)
                MssqlCommun.AddParamToCommand(cmd, "id_Objet2", System.Data.SqlDbType.BigInt, .IdObjet2)
                ' TypeRef is overwritten on the caller's object itself, so after the insert the
                ' passed ObjetRef shows the type that was stored.
                If ObjetRef.IsTaskObjectReference(MyBase.Session, newObjetRef) Then
                    .TypeRef = ObjetRefTypes.TaskObjectReference
                End If
                MssqlCommun.AddParamToCommand(cmd, "typeRef", System.Data.SqlDbType.BigInt, .TypeRef)
                ' The boolean is stored as a single character through GetCharFromBoolean;
                ' CreateObjetRefFromDataReader turns it back with SetBooleanFromChar.
                MssqlCommun.AddParamToCommand(cmd, "includeindiary", System.Data.SqlDbType.Char, MssqlCommun.GetCharFromBoolean(.IsIncludeInDiary))
                ' A rank of 0 is stored as NULL. On reading, a NULL rank is skipped, so the object
                ' keeps whatever Rank a new ObjetRef starts with.
                If .Rank = 0 Then
                    MssqlCommun.AddParamToCommand(cmd, "rank", System.Data.SqlDbType.Int, System.DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "rank", System.Data.SqlDbType.Int, .Rank)
                End If
            End With

            cmd.ExecuteNonQuery()

            If bMustCommit Then
                MyBase.Session.CommitTransaction()
            End If

        Catch ex As System.Exception
            If bMustCommit Then
                MyBase.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertObjetRef'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "InsertObjetRef") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Indique si l'objet passé en paramètre fait référence ou est référencé par un autre objet
    ''' </summary>
    ''' <param name="IdObjet">ID de l'objet</param>
    ''' <returns>Vrai ou Faux</returns>
    Public Function HasReferences(ByVal IdObjet As Long) As Boolean Implements IObjetRefDAL.HasReferences
        Dim bResult As Boolean
        Dim drReader As System.Data.SqlClient.SqlDataReader = Nothing
        Dim cmd As System.Data.SqlClient.SqlCommand = Nothing

        ' Both joins require the linked object to exist in OBJET with SUPPRIME other than 'O'.
        ' Under SQL comparison rules a NULL SUPPRIME also fails the test. A link where either end
        ' is marked deleted therefore does not count. TOP 1 stops at the first qualifying row,
        ' since only existence matters.
        cmd = MssqlCommun.CreateMssqlTextCommand(
            "SELECT TOP 1 OBJ1.ID FROM OBJET_REF " &
            "INNER JOIN OBJET OBJ1 ON OBJET_REF.ID_OBJET1 = OBJ1.ID AND OBJ1.SUPPRIME <> 'O' " &
            "INNER JOIN OBJET OBJ2 ON OBJET_REF.ID_OBJET2 = OBJ2.ID AND OBJ2.SUPPRIME <> 'O' " &
            "WHERE (ID_OBJET1 = @IDOBJET OR ID_OBJET2 = @IDOBJET)" _
            , Me.DataSourceConnection)
        MyBase.Session.BindToTransaction(cmd)

        MssqlCommun.AddParamToCommand(cmd, "IDOBJET", System.Data.SqlDbType.BigInt, IdObjet)

        Try
            drReader = cmd.ExecuteReader()

            ' bResult starts as False, so an object with no qualifying link returns False without
            ' any further check.
            If drReader.Read() Then
                bResult = True
            End If
        Catch ex As System.Exception
            m_logger.Error("Erreur HasReferences", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "HasReferences") & ex.Message, ex)
        Finally
            If drReader IsNot Nothing AndAlso Not drReader.IsClosed Then
                drReader.Close()
                drReader.Dispose()
            End If
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

        Return bResult
    End Function
    ''' <summary>
    ''' Mise à jour de la jointure (propriétés) - Un sens
    ''' </summary>
    ''' <param name="idObjet1">Id objet joint</param>
    ''' <param name="idObjet2">Id joint de l'objet</param>
    ''' <param name="isIncludeInDiary">Indicateur de prise en compte dans le diary</param>
    ''' <param name="rank">Rang de la jointure</param>
    Public Sub UpdateObjetRef(ByVal idObjet1 As Long, ByVal idObjet2 As Long, ByVal isIncludeInDiary As Boolean, ByVal rank As Integer) Implements IObjetRefDAL.UpdateObjetRef
        Dim bMustCommit As Boolean
        Dim cmd As System.Data.SqlClient.SqlCommand = Nothing
        Dim cmd2 As System.Data.SqlClient.SqlCommand = Nothing

        If MyBase.Session.TransactionState = GALMEZA.Weldarex.AlroTo.Commun.DAL.DALSession.TransactionStates.NoTransaction Then
            bMustCommit = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            'Jointure Gauche vers droite 
            cmd = MssqlCommun.CreateMssqlTextCommand("UPDATE OBJET_REF SET INCLUDEINDIARY=@includeindiary, RANK=@rank WHERE ID_OBJET1=@idobjet1 AND ID_OBJET2=@idobjet2", Me.DataSourceConnection)
            MyBase.Session.BindToTransaction(cmd)

            MssqlCommun.AddParamToCommand(cmd, "includeindiary", System.Data.SqlDbType.Char, MssqlCommun.GetCharFromBoolean(isIncludeInDiary))
            ' Same encoding as InsertObjetRef: a rank of 0 becomes NULL in the table.
            If rank = 0 Then
                MssqlCommun.AddParamToCommand(cmd, "rank", System.Data.SqlDbType.Int, System.DBNull.Value)
            Else
                MssqlCommun.AddParamToCommand(cmd, "rank", System.Data.SqlDbType.Int, rank)
            End If


            MssqlCommun.AddParamToCommand(cmd, "idobjet1", System.Data.SqlDbType.BigInt, idObjet1)
            MssqlCommun.AddParamToCommand(cmd, "idobjet2", System.Data.SqlDbType.BigInt, idObjet2)

            cmd.ExecuteNonQuery()

            'Jointure droite vers gauche 
            cmd2 = MssqlCommun.CreateMssqlTextCommand("UPDATE OBJET_REF SET INCLUDEINDIARY=@includeindiary, RANK=@rank WHERE ID_OBJET1=@idobjet1 AND ID_OBJET2=@idobjet2", Me.DataSourceConnection)
            MyBase.Session.BindToTransaction(cmd2)

            MssqlCommun.AddParamToCommand(cmd2, "includeindiary", System.Data.SqlDbType.Char, MssqlCommun.GetCharFromBoolean(isIncludeInDiary))
            If rank = 0 Then
                MssqlCommun.AddParamToCommand(cmd2, "rank", System.Data.SqlDbType.Int, System.DBNull.Value)
            Else
                MssqlCommun.AddParamToCommand(cmd2, "rank", System.Data.SqlDbType.Int, rank)
            End If

            ' The swap happens here: @idobjet1 receives idObjet2 and @idobjet2 receives idObjet1.
            MssqlCommun.AddParamToCommand(cmd2, "idobjet1", System.Data.SqlDbType.BigInt, idObjet2)
            MssqlCommun.AddParamToCommand(cmd2, "idobjet2", System.Data.SqlDbType.BigInt, idObjet1)

            cmd2.ExecuteNonQuery()

            ' Both updates share the one transaction, so when this call owns it they are committed
            ' together or rolled back together.
            If bMustCommit Then MyBase.Session.CommitTransaction()
        Catch ex As System.Exception
            If bMustCommit Then MyBase.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateObjetRef'", ex)
            Throw New GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateObjetRef") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            ' Both commands are released whatever the outcome; cmd2 is still Nothing if the first
            ' update failed.
            If cmd2 IsNot Nothing Then cmd2.Dispose()
        End Try
    End Sub

#Region " Private methods "
    ''' <summary>
    ''' Maps the current reader row to a new ObjetRef using fixed ordinals 0 to 4, which must follow
    ''' the column order of the SELECT statements above. The reader is only read from; advancing and
    ''' closing it stay with the caller.
    ''' </summary>
    Private Function CreateObjetRefFromDataReader(ByRef objReader As System.Data.SqlClient.SqlDataReader) As ObjetRef
        Dim obj As New ObjetRef()

        With objReader
            ' GetInt64 and GetInt32 require the id columns to come back as bigint and TYPEREF as
            ' int; another column type makes the typed getter throw, and the caller wraps that in
            ' DALException.
            obj.IdObjet1 = .GetInt64(0)
            obj.IdObjet2 = .GetInt64(1)
            obj.TypeRef = .GetInt32(2)
            ' GetString throws on a NULL INCLUDEINDIARY, so every row is expected to carry that
            ' character.
            obj.IsIncludeInDiary = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(3)))
            ' RANK is read as a decimal and converted to Int32, and only when it is not NULL. For
            ' example, a stored 3 gives Rank = 3, while NULL (written for rank 0) leaves Rank
            ' untouched.
            If Not .IsDBNull(4) Then obj.Rank = Convert.ToInt32(.GetDecimal(4))
        End With

        Return obj
    End Function

#End Region

End Class
