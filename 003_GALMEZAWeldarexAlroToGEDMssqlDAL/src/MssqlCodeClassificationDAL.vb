' Reads and writes classification codes in the CODECLASSIFICATION table, along with their links to
' retention rules in CODEREGLE, on SQL Server. Each public method builds a parameterized text
' command on the session's connection and enlists it in the session's current transaction. It then
' runs the command and turns each row into an object through CreateCodeFromDataReader or
' CreateRegleConservationFromDataReader, which read columns by position. Errors are logged and
' rethrown as DALException, except for the domain exceptions that are passed through. The insert,
' update and delete methods open a transaction only when none is open, so they can run inside a
' caller's transaction; the recursive delete depends on this. Insert and Update check the parent
' code and code uniqueness through the fetch methods before writing.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports System.Text
Imports System.Collections.Generic
Imports System.ComponentModel

''' <summary>
''' SQL Server implementation of ICodeClassificationDAL. The connection and transaction both come
''' from the inherited Session, so an instance keeps no database state of its own between calls.
''' </summary>
Public Class MssqlCodeClassificationDAL
    Inherits BaseDAL
    Implements ICodeClassificationDAL

    ''' <summary>
    ''' Format string whose {0} takes the command name. Callers append the inner exception's message
    ''' after the colon, for example "...execute the 'GetAllCodeClass' command on the Mssql data
    ''' source: " followed by the provider's text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    ''' <summary>
    ''' Seventeen columns in exactly the order CreateCodeFromDataReader reads by index 0 to 16. The
    ''' query has no WHERE, so GetCodeClassListBy, its only user, adds one. Other methods repeat
    ''' this column list inline, and every copy must keep this order.
    ''' </summary>
    Private Const SQLFETCHCODE As String = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,  CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, APPROUVELE, TITRE_2, REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION"
    Private Const SQLFETCHREGLE As String = "SELECT R.ID, R.IDCONVENTION, R.CODE, R.TITRE, R.REMARQUE, R.DESCRIPTEUR, R.NUMEROCALENDRIER, R.DATEAPPROBATION, R.ESSENTIEL, R.PRIMAIREDELAISACTIF, R.PRIMAIRESUPPORTACTIF, R.PRIMAIREREMARQUEACTIF, R.PRIMAIREDELAISSEMIACTIF, R.PRIMAIRESUPPORTSEMIACTIF, R.PRIMAIREREMARQUESEMIACTIF, R.PRIMAIREDELAISINACTIF, R.PRIMAIRESUPPORTINACTIF, R.PRIMAIREREMARQUEINACTIF, R.SECONDAIREDELAISACTIF, R.SECONDAIRESUPPORTACTIF, R.SECONDAIREREMARQUEACTIF, R.SECONDAIREDELAISSEMIACTIF, R.SECONDAIRESUPPORTSEMIACTIF, R.SECONDAIREREMARQUESEMIACTIF, R.SECONDAIREDELAISINACTIF, R.SECONDAIRESUPPORTINACTIF, R.SECONDAIREREMARQUEINACTIF, R.SPECIFIQUE, R.PRIMAIRESUPPORTACTIF2, R.PRIMAIRESUPPORTACTIF3, R.PRIMAIRESUPPORTSEMIACTIF2, R.PRIMAIRESUPPORTSEMIACTIF3, R.PRIMAIRESUPPORTINACTIF2, R.PRIMAIRESUPPORTINACTIF3, R.SECONDAIRESUPPORTACTIF2, R.SECONDAIRESUPPORTACTIF3, R.SECONDAIRESUPPORTSEMIACTIF2, R.SECONDAIRESUPPORTSEMIACTIF3, R.SECONDAIRESUPPORTINACTIF2, R.SECONDAIRESUPPORTINACTIF3, R.CREELE, R.CREEPAR, R.MODIFIELE, R.MODIFIEPAR, R.INACTIVEDATE, R.BANQUESDONNEES, R.SYSTEMESINFORMATIQUES, R.NOANNEXES, R.TYPEDOCUMENTS, R.FLR, R.APPLYPARAMRULERCALDATES, R.CALCDATPHYSASA, R.CALCDATPHYSSAI, R.CALCDATELECTASA, R.CALCDATELECTSAI, R.DUREECONSERVATION, R.RECUEIL, R.REGLE_RECUEIL, R.CONFIDENTIEL, R.NUM_PRIMAIREDELAISACTIF, R.NUM_PRIMAIRESUPPORTACTIF, R.NUM_PRIMAIREREMARQUEACTIF, R.NUM_PRIMAIREDELAISSEMIACTIF, R.NUM_PRIMAIRESUPPORTSEMIACTIF, R.NUM_PRIMAIREREMARQUESEMIACTIF, R.NUM_PRIMAIREDELAISINACTIF, R.NUM_PRIMAIRESUPPORTINACTIF, R.NUM_PRIMAIREREMARQUEINACTIF, R.NUM_SECONDAIREDELAISACTIF, R.NUM_SECONDAIRESUPPORTACTIF, R.NUM_SECONDAIREREMARQUEACTIF, R.NUM_SECONDAIREDELAISSEMIACTIF, R.NUM_SECONDAIRESUPPORTSEMIACTIF, R.NUM_SECONDAIREREMARQUESEMIACT, R.NUM_SECONDAIREDELAISINACTIF, R.NUM_SECONDAIRESUPPORTINACTIF, R.NUM_SECONDAIREREMARQUEINACTIF, R.REMARQUEGENERALE, U.IDGROUPEUNITEADM, R.CALCALDATOBJ365ASA, R.CALCALDATOBJ365SAI , R.TITRERECUEIL, R.RECUEILMANUEL, R.IDREGLERECUEIL, R.IDRECUEIL FROM REGLECONSERVATION As R  LEFT OUTER JOIN SYGID_UNITEADMGROUPEAREGLE U ON U.IDREGLE = R.ID, CODEREGLE WHERE R.ID = CODEREGLE.IDREGLECONSERVATiON And CODEREGLE.IDCODECLASSIFICATION = @IDCodeClassification "
    ''' <summary>
    ''' One logger shared by every instance. Each catch block writes to it before rethrowing.
    ''' </summary>
    Private Shared m_logger As GALMEZA.Weldarex.AlroTo.Commun.Logger = LoggingManager.GetLogger

    ''' <summary>
    ''' Returns True when at least one child row has a null INACTIVEDATE. A child with any inactive
    ''' date, even a future one, is not counted, which differs from the loadOnlyActiveCode filter.
    ''' Specific and non-specific children are both counted.
    ''' </summary>
    Public Function CodeAvecDesEnfants(ByVal CodeClassificationId As Long) As Boolean Implements ICodeClassificationDAL.CodeAvecDesEnfants

        Dim cmd As SqlCommand = Nothing
        Try
            ' Built inside the Try, so a failure while creating or binding the command is also
            ' logged and wrapped in DALException.
            cmd = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM CODECLASSIFICATION WHERE IDPARENT = @ID AND INACTIVEDATE IS NULL", DataSourceConnection)
            ' Binding is needed whenever a transaction is open on the connection, because
            ' SqlClient refuses to run a command on a connection with a pending local transaction
            ' unless the command is enlisted in it.
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, CodeClassificationId)

            ' COUNT(*) comes back as an Int32 and CLng widens it. For example, 0 gives False and 2
            ' gives True.
            Return CLng(cmd.ExecuteScalar()) > 0
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CodeAvecDesEnfants'", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "CodeAvecDesEnfants") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads one code by ID. When no row matches, it throws RecordInexistantException and never
    ''' returns Nothing.
    ''' </summary>
    Public Function FetchCodeClassification(ByVal CodeClassificationID As Long) As CodeClassification Implements ICodeClassificationDAL.FetchCodeClassification
        Dim objReader As SqlDataReader = Nothing
        ' The command is created and bound before the Try, so an error at this stage reaches the
        ' caller unwrapped and is not logged here.
        Dim command As SqlCommand = MssqlCommun.CreateMssqlTextCommand("SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,  CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, APPROUVELE, TITRE_2, REMARQUE_2, TYPE_INTERVENTION FROM CODECLASSIFICATION WHERE ID = @ID", DataSourceConnection)
        Session.BindToTransaction(command)
        MssqlCommun.AddParamToCommand(command, "ID", SqlDbType.BigInt, CodeClassificationID)

        Try
            ' SingleRow lets the provider stop after the first row, and only that row is mapped.
            objReader = command.ExecuteReader(System.Data.CommandBehavior.SingleRow)
            If objReader.Read Then
                Return CreateCodeFromDataReader(objReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au code de classification ID #" & CodeClassificationID)
            End If

        Catch ex As RecordInexistantException
            Throw

        Catch ex As Exception
            m_logger.Error("Erreur de lecture: ", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "FetchCodeClassification") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not command Is Nothing Then command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the non-specific codes of one convention ordered by CODE, inactive ones included.
    ''' When nothing matches, the list is empty.
    ''' </summary>
    Public Function FetchCodeClassificationList(ByVal IDConvention As Long) As CodeClassificationList Implements ICodeClassificationDAL.FetchCodeClassificationList
        Dim objList As New CodeClassificationList
        Dim objCommand As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,  "
        objCommand.CommandText += "CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, APPROUVELE, TITRE_2, REMARQUE_2, TYPE_INTERVENTION "
        ' SPECIFIQUE is compared with the text '0', which matches the "0"/"1" strings that Insert
        ' and Update write.
        objCommand.CommandText += "FROM CODECLASSIFICATION WHERE SPECIFIQUE = '0' AND IDCONVENTION = @IDConvention order by CODE"

        MssqlCommun.AddParamToCommand(objCommand, "IDConvention", SqlDbType.BigInt, IDConvention)

        Try
            objReader = objCommand.ExecuteReader()
            Dim objCode As CodeClassification = Nothing
            While objReader.Read
                ' Rows are mapped one by one while the reader is open, so the mapping must not run
                ' another command on the same connection.
                objCode = CreateCodeFromDataReader(objReader)
                objList.Add(objCode)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur FetchCodeClassificationList", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "FetchCodeClassificationList") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try
        Return objList
    End Function

    ''' <summary>
    ''' Uses the same filter as FetchCodeClassificationList but with no ordering. The rows go into a
    ''' DataSet table whose columns follow the SELECT, and they skip CreateCodeFromDataReader, so
    ''' EncodeString is never applied to these values.
    ''' </summary>
    Public Function FetchDatasetOfCodeClassificationList(ByVal IDConvention As Long) As DataSet Implements ICodeClassificationDAL.FetchDatasetOfCodeClassificationList

        Dim objDataSet As New DataSet()
        Dim objCommand As SqlCommand = Nothing

        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,  "
        objCommand.CommandText += "CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, APPROUVELE, TITRE_2, REMARQUE_2, TYPE_INTERVENTION "
        objCommand.CommandText += "FROM CODECLASSIFICATION WHERE SPECIFIQUE = '0' AND IDCONVENTION = @IDConvention "

        MssqlCommun.AddParamToCommand(objCommand, "IDConvention", SqlDbType.BigInt, IDConvention)

        Try
            Dim objDataAdapter As SqlDataAdapter = New SqlDataAdapter(objCommand)

            ' Fill opens the connection if it is closed and restores its earlier state afterwards,
            ' so this method does not need the connection to be open beforehand.
            objDataAdapter.Fill(objDataSet)
        Catch ex As Exception
            m_logger.Error("Erreur FetchDatasetOfCodeClassificationList", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "FetchDatasetOfCodeClassificationList") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try

        Return objDataSet
    End Function


    ''' <summary>
    ''' Lists a convention's codes for copying a plan. Rows titled exactly 'Code Ajouter Par
    ''' Calendrier' are skipped, and inactive codes are kept. The &lt;&gt; test also drops rows
    ''' whose TITRE is NULL, because a comparison with NULL is never true.
    ''' </summary>
    Public Function FetchCodeClassListCopyPlan(ByVal IDConvention As Long, ByVal ExclureSpecifique As Boolean) As CodeClassificationList Implements ICodeClassificationDAL.FetchCodeClassListCopyPlan
        Dim objList As New CodeClassificationList
        Dim objCommand As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,  "
        objCommand.CommandText += "CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, APPROUVELE, TITRE_2, REMARQUE_2, TYPE_INTERVENTION "
        objCommand.CommandText += "FROM CODECLASSIFICATION WHERE IDCONVENTION = @IDConvention AND TITRE <> 'Code Ajouter Par Calendrier'"
        MssqlCommun.AddParamToCommand(objCommand, "IDConvention", SqlDbType.BigInt, IDConvention)

        If ExclureSpecifique Then
            ' Added after the parameter is created, which works because parameters bind by name.
            ' It must still go before the ORDER BY that is appended just below.
            objCommand.CommandText += " AND SPECIFIQUE = '0'"
        End If

        objCommand.CommandText += "  order by CODE"

        Try
            objReader = objCommand.ExecuteReader()
            Dim objCode As CodeClassification = Nothing
            While objReader.Read
                objCode = CreateCodeFromDataReader(objReader)
                objList.Add(objCode)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur FetchCodeClassificationList", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "FetchCodeClassificationList") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try
        Return objList
    End Function

    ''' <summary>
    ''' Pour retourner les enfant d'un code a un idconvention et iD de code donnée
    ''' </summary>
    ''' <param name="IDConvention"></param>
    ''' <param name="IdParent"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FetchEnfantCodeClassificationList(ByVal IDConvention As Long, ByVal IdParent As Long, Optional ByVal loadOnlyActiveCode As Boolean = False) As CodeClassificationList Implements ICodeClassificationDAL.FetchEnfantCodeClassificationList
        ' Returns only the direct, non-specific children of IdParent within the convention, one
        ' level deep. DeleteCodeClassification calls it with the default False, so inactive
        ' children are included there.
        Dim objList As New CodeClassificationList
        Dim objCommand As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection
        Session.BindToTransaction(objCommand)
        objCommand.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,  "
        objCommand.CommandText += "CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, APPROUVELE, TITRE_2, REMARQUE_2, TYPE_INTERVENTION "
        objCommand.CommandText += "FROM CODECLASSIFICATION WHERE SPECIFIQUE = '0' And IDCONVENTION = @IDConvention And IDPARENT = @IdParent"
        ' Active means no inactive date, or one that is today or later by the server clock. For
        ' example, a child that becomes inactive tomorrow is still loaded.
        If (loadOnlyActiveCode = True) Then
            ' on veut charger seulement le code actif ...
            objCommand.CommandText += " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= GetDate())"

        End If

        MssqlCommun.AddParamToCommand(objCommand, "IDConvention", SqlDbType.BigInt, IDConvention)
        MssqlCommun.AddParamToCommand(objCommand, "IdParent", SqlDbType.BigInt, IdParent)

        Try
            objReader = objCommand.ExecuteReader()
            Dim objCode As CodeClassification = Nothing
            While objReader.Read
                objCode = CreateCodeFromDataReader(objReader)
                objList.Add(objCode)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur FetchCodeClassificationList", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "FetchCodeClassificationList") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try

        Return objList
    End Function

    ''' <summary>
    ''' Returns the distinct codes of a convention as strings, trimmed on both sides and sorted by
    ''' the trimmed value.
    ''' </summary>
    Public Function GetAllCodeClass(ByVal IDConvention As Long, ByVal exclureSpecifique As Boolean) As List(Of String) Implements ICodeClassificationDAL.GetAllCodeClass
        Dim objList As New List(Of String)
        Dim cmd As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        ' Trimming happens before DISTINCT, so " A1" and "A1 " collapse into one entry, "A1".
        cmd = MssqlCommun.CreateMssqlTextCommand("SELECT DISTINCT RTRIM(LTRIM(CODE)) FROM CODECLASSIFICATION WHERE IDCONVENTION = @IDConvention", DataSourceConnection)

        Session.BindToTransaction(cmd)

        MssqlCommun.AddParamToCommand(cmd, "IDConvention", SqlDbType.BigInt, IDConvention)

        If exclureSpecifique Then
            ' The parameter was added before this text, and the order does not matter because SQL
            ' Server matches parameters by name.
            cmd.CommandText += " AND SPECIFIQUE = '0'"
        End If

        cmd.CommandText += "  order by RTRIM(LTRIM(CODE))"

        Try
            objReader = cmd.ExecuteReader()
            While objReader.Read
                ' GetString has no null check, so the CODE column must never be NULL for these
                ' rows.
                objList.Add(BaseDAL.EncodeString(objReader.GetString(0)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur GetAllCodeClass", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "GetAllCodeClass") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return objList
    End Function

    ''' <summary>
    ''' Returns True when a different row, with an ID other than codeClassificationId, in the same
    ''' convention and non-specific, has exactly this code. For example, if code "100" exists with
    ''' ID 7, an update of ID 7 returns False, while a new code with ID 0 returns True.
    ''' </summary>
    Public Function FetchNomCodeExistant(ByVal code As String, ByVal codeClassificationId As Long, ByVal conventionId As Long) As Boolean Implements ICodeClassificationDAL.FetchNomCodeExistant
        Dim objCommand As SqlCommand = Nothing
        Dim reponse As Boolean = False
        Dim objReader As SqlDataReader = Nothing

        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,  "
        objCommand.CommandText += "CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, APPROUVELE, TITRE_2, REMARQUE_2, TYPE_INTERVENTION "
        objCommand.CommandText += "FROM CODECLASSIFICATION WHERE CODE = @CODE AND ID <> @ID AND IdConvention = @IdConvention And SPECIFIQUE = '0'"

        MssqlCommun.AddParamToCommand(objCommand, "CODE", SqlDbType.NVarChar, code)
        MssqlCommun.AddParamToCommand(objCommand, "ID", SqlDbType.BigInt, codeClassificationId)
        MssqlCommun.AddParamToCommand(objCommand, "IDConvention", SqlDbType.BigInt, conventionId)

        Try
            objReader = objCommand.ExecuteReader()
            ' Only existence matters, so the loop stops at the first row without mapping it.
            While objReader.Read
                reponse = True
                Exit While
            End While
        Catch ex As Exception
            m_logger.Error("Erreur D'executeNonQuery", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "CodeAvecDesEnfants") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try

        Return reponse
    End Function

    ''' <summary>
    ''' Deletes the non-specific child codes first, recursing depth-first so leaves go before
    ''' their parents, and then deletes this code. Every non-specific child goes, inactive ones
    ''' included.
    ''' </summary>
    Public Sub DeleteCodeClassification(ByVal CodeClassificationId As Long) Implements ICodeClassificationDAL.DeleteCodeClassification
        ' Both strings are passed to the two CanDeleteClassificationCode checks below. When a
        ' check fails, their values are joined as "entity,message" into the exception text.
        Dim message As String = String.Empty
        Dim NomEntiteAssociee As String = String.Empty
        Dim CodeClass As New CodeClassification

        ' Only the call that starts the transaction commits or rolls it back. Inside a
        ' caller's transaction, this method runs its statements and leaves the outcome to the
        ' caller. It is begun before the children are deleted, so they are rolled back with
        ' this code when a check here or below refuses the delete.
        Dim commencedTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            commencedTransaction = True
            Session.BeginTransaction()
        End If

        Dim cmd As SqlCommand = Nothing
        Try
            ' Every child is counted, inactive ones too (CodeAvecDesEnfants counts only those
            ' with no inactive date), so that inactive children go with their parent too.
            cmd = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM CODECLASSIFICATION WHERE IDPARENT = @ID", DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, CodeClassificationId)
            ' Any child at all, specific or not, triggers the fetch and recursion below.
            Dim avecDesEnfants As Boolean = CLng(cmd.ExecuteScalar()) > 0
            ' Disposed here because the variable is reused for the DELETE further down, and the
            ' Finally block only disposes the last command it holds.
            cmd.Dispose()
            If (avecDesEnfants) Then
                ' The code is loaded only to get its IdConvention, because the child query filters
                ' on convention as well as parent.
                CodeClass = FetchCodeClassification(CodeClassificationId)
                Dim listCodeEnfant As CodeClassificationList = FetchEnfantCodeClassificationList(CodeClass.IdConvention, CodeClassificationId)
                For Each codeE As CodeClassification In listCodeEnfant
                    ' Each recursive call runs its own dependency checks inside this
                    ' transaction. If a child fails its checks, the throw comes out here, and
                    ' the siblings deleted before it are rolled back with the rest.
                    DeleteCodeClassification(codeE.ID)
                Next

            End If

            ' The checks run only after every descendant is gone in this transaction. If either
            ' check returns False, nothing is deleted at this level, and the exception travels up
            ' through the callers.
            If Not Calendrier.CanDeleteClassificationCode(Session, CodeClassificationId, message, NomEntiteAssociee) Then

                m_logger.Error("Delete non permis car le code à des items qui lui sont liés")
                Throw New CodeClassificationValidationException(NomEntiteAssociee & "," & message)
            End If

            If Not ContenuSommaire.CanDeleteClassificationCode(Session, CodeClassificationId, message, NomEntiteAssociee) Then

                m_logger.Error("Delete non permis car le code à des contenus sommaires qui lui sont liés")

                Throw New CodeClassificationContenuException(NomEntiteAssociee & "," & message)
            End If

            cmd = New SqlCommand()
            cmd.Connection = Me.DataSourceConnection
            Session.BindToTransaction(cmd)
            ' T-SQL accepts DELETE without FROM. The command type defaults to Text, so none is
            ' set.
            cmd.CommandText = "DELETE CODECLASSIFICATION WHERE ID = @IDCodeClassification"
            MssqlCommun.AddParamToCommand(cmd, "IDCodeClassification", SqlDbType.BigInt, CodeClassificationId)

            cmd.ExecuteNonQuery()

            ' Nested recursive calls find a transaction already open and skip this step, so only
            ' the outermost call commits the whole tree at once.
            If commencedTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As CodeClassificationValidationException
            If commencedTransaction Then Session.RollbackTransaction()
            Throw
        Catch ex As CodeClassificationContenuException
            If commencedTransaction Then Session.RollbackTransaction()
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur lors de la destruction d'un code de classification", ex)

            If commencedTransaction Then
                Session.RollbackTransaction()
            End If
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "DeleteDelaisConservation") & ex.Message, ex)

        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the code and its rule links, then returns the same object with ID set to the new
    ''' identity value.
    ''' </summary>
    Public Function InsertCodeClassification(ByVal newCodeClassification As CodeClassification) As CodeClassification Implements ICodeClassificationDAL.InsertCodeClassification
        Dim commencedTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            commencedTransaction = True
            Session.BeginTransaction()
        End If

        Dim cmd As SqlCommand = Nothing
        Dim CodeId As Long

        Try
            ' A parent ID of 0 means a top-level code, so no check is made. Otherwise
            ' FetchCodeClassification throws RecordInexistantException for a missing parent, and
            ' the catch below rolls back and rethrows it.
            If Not newCodeClassification.IdCodeClassificationParent = 0 AndAlso FetchCodeClassification(newCodeClassification.IdCodeClassificationParent) Is Nothing Then
                Throw New RecordInexistantException("Le IdCodeClassificationParent : " & newCodeClassification.IdCodeClassificationParent.ToString & " ne correspond pas à un Code de classification valide")
            End If

            If newCodeClassification.ValidationCodeUnique Then
                ' The new object's own ID is passed as the row to exclude. An unsaved code
                ' therefore sees any other non-specific row with the same code in its convention
                ' as a clash.
                If FetchNomCodeExistant(newCodeClassification.Code, newCodeClassification.ID, newCodeClassification.IdConvention) Then
                    Throw New CodeClassificationValidationCodeExistantException("Code : " & newCodeClassification.ID.ToString & " déjà éxistant dans la base de donnée")
                End If
            End If


            Dim strSQL As String
            ' SCOPE_IDENTITY returns the identity produced by this INSERT in this batch, not one
            ' made by a trigger, and the SET copies it into the output parameter.
            strSQL = "INSERT INTO CODECLASSIFICATION (IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,CREEPAR,MODIFIELE,MODIFIEPAR,INACTIVEDATE,APPROUVELE,TITRE_2, REMARQUE_2, TYPE_INTERVENTION) VALUES (@IDPARENT, @IDCONVENTION, @CODE, @TITRE, @REMARQUE, @DESCRIPTEUR, @SPECIFIQUE, @Creele,@CreerPar,@Modifiele,@ModifierPar,@INACTIVEDATE,@APPROUVELE,@titre_2,@remarque_2,@type_intervention) SET @ID = SCOPE_IDENTITY()"
            cmd = MssqlCommun.CreateMssqlTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(cmd)

            Dim outputIdParam As New SqlParameter("@Id", SqlDbType.BigInt)
            outputIdParam.Direction = ParameterDirection.Output

            With newCodeClassification

                MssqlCommun.AddParamToCommand(cmd, "IDPARENT", SqlDbType.BigInt, .IdCodeClassificationParent)
                MssqlCommun.AddParamToCommand(cmd, "IDCONVENTION", SqlDbType.BigInt, .IdConvention)
                MssqlCommun.AddParamToCommand(cmd, "CODE", SqlDbType.NVarChar, .Code)
                MssqlCommun.AddParamToCommand(cmd, "TITRE", SqlDbType.NVarChar, .Titre)

                ' For a String, "= Nothing" is true for both Nothing and "". Both cases therefore
                ' store an empty string rather than NULL, unlike TITRE_2, REMARQUE_2 and
                ' TYPE_INTERVENTION, which store NULL when empty.
                If (.Remarque = Nothing) Then
                    MssqlCommun.AddParamToCommand(cmd, "REMARQUE", SqlDbType.NVarChar, "")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "REMARQUE", SqlDbType.NVarChar, .Remarque)
                End If

                If (.Descripteur = Nothing) Then
                    MssqlCommun.AddParamToCommand(cmd, "DESCRIPTEUR", SqlDbType.NVarChar, "")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "DESCRIPTEUR", SqlDbType.NVarChar, .Descripteur)
                End If

                ' The Boolean is stored as the text "0" or "1", which CreateCodeFromDataReader and
                ' the SPECIFIQUE = '0' filters read back.
                Dim str As String = "0"
                If (.Specifique) Then
                    str = "1"
                End If
                MssqlCommun.AddParamToCommand(cmd, "SPECIFIQUE", SqlDbType.NVarChar, str)
                ' Must run before the next four parameters, which read CreerLe, CreerPar,
                ' ModifieLe and ModifiePar from the object right after this call.
                .ModifyDateCreeUserProperties()
                MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, .CreerLe)
                MssqlCommun.AddParamToCommand(cmd, "CreerPar", SqlDbType.VarChar, .CreerPar)
                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifierPar", SqlDbType.VarChar, .ModifiePar)

                ' A date equal to Nothing is sent as DBNull, so the column holds NULL, and the
                ' active-code filters treat a NULL as never inactive.
                If (.InactiveDate = Nothing) Then
                    MssqlCommun.AddParamToCommand(cmd, "INACTIVEDATE", SqlDbType.DateTime, System.DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "INACTIVEDATE", SqlDbType.DateTime, .InactiveDate)
                End If
                If (.ApprobationDate = Nothing) Then
                    MssqlCommun.AddParamToCommand(cmd, "APPROUVELE", SqlDbType.DateTime, System.DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "APPROUVELE", SqlDbType.DateTime, .ApprobationDate)
                End If

                If String.IsNullOrEmpty(.Titre2) Then
                    MssqlCommun.AddParamToCommand(cmd, "titre_2", SqlDbType.NVarChar, System.DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "titre_2", SqlDbType.NVarChar, .Titre2)
                End If
                If String.IsNullOrEmpty(.Remarque2) Then
                    MssqlCommun.AddParamToCommand(cmd, "remarque_2", SqlDbType.NVarChar, System.DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "remarque_2", SqlDbType.NVarChar, .Remarque2)
                End If

                If String.IsNullOrEmpty(.TypeIntervention) Then
                    MssqlCommun.AddParamToCommand(cmd, "type_intervention", SqlDbType.NVarChar, System.DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "type_intervention", SqlDbType.NVarChar, .TypeIntervention)
                End If

                cmd.Parameters.Add(outputIdParam)

            End With
            cmd.ExecuteNonQuery()

            ' The output value is available only after ExecuteNonQuery returns, and it becomes the
            ' foreign key for the links below.
            CodeId = CType(outputIdParam.Value, Long)

            strSQL = "INSERT INTO CODEREGLE(IDCODECLASSIFICATION, IDREGLECONSERVATION) VALUES (@IDCODE, @IDREGLE)"

            ' Writes one CODEREGLE row per rule in the list, and none when the list is empty. The
            ' previous command is disposed before each replacement.
            For Each r As RegleConservation In newCodeClassification.ListeRegleConservation
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = MssqlCommun.CreateMssqlTextCommand(strSQL, DataSourceConnection)
                Session.BindToTransaction(cmd)
                MssqlCommun.AddParamToCommand(cmd, "IDCODE", SqlDbType.BigInt, CodeId)
                MssqlCommun.AddParamToCommand(cmd, "IDREGLE", SqlDbType.BigInt, r.ID)
                cmd.ExecuteNonQuery()
            Next

            If commencedTransaction Then Session.CommitTransaction()

        Catch ex As RecordInexistantException
            If commencedTransaction Then Session.RollbackTransaction()
            Throw
        Catch ex As CodeClassificationValidationCodeExistantException
            If commencedTransaction Then Session.RollbackTransaction()
            Throw New CodeClassificationValidationCodeExistantException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "InsertCodeClassification") & ex.Message, ex)

        Catch ex As Exception
            m_logger.Error("Erreur lors de l'insertion d'un code de classification", ex)

            If commencedTransaction Then
                Session.RollbackTransaction()
            End If
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "InsertCodeClassification") & ex.Message, ex)

        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        ' Reached only on success, since every catch throws. The caller's object is changed in
        ' place and then returned.
        newCodeClassification.ID = CodeId

        Return newCodeClassification
    End Function

    ''' <summary>
    ''' Rewrites every editable column of the row and replaces its rule links with the object's
    ''' current list. The creation audit columns are not touched.
    ''' </summary>
    Public Sub UpdateCodeClassification(ByVal objCodeClassification As CodeClassification) Implements ICodeClassificationDAL.UpdateCodeClassification
        Dim cmd As SqlCommand = Nothing
        Dim commencedTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            commencedTransaction = True
            Session.BeginTransaction()
        End If

        Try
            ' The same parent and uniqueness checks as in Insert. Here the object's own ID
            ' excludes the row being updated, so keeping its own code is not a clash.
            If Not objCodeClassification.IdCodeClassificationParent = 0 AndAlso FetchCodeClassification(objCodeClassification.IdCodeClassificationParent) Is Nothing Then
                Throw New RecordInexistantException("Le IdCodeClassificationParent : " & objCodeClassification.IdCodeClassificationParent.ToString & " ne correspond pas à un Code de classification valide")
            End If

            If objCodeClassification.ValidationCodeUnique Then
                If FetchNomCodeExistant(objCodeClassification.Code, objCodeClassification.ID, objCodeClassification.IdConvention) Then
                    Throw New CodeClassificationValidationCodeExistantException("Code : " & objCodeClassification.ID.ToString & " déjà éxistant dans la base de donnée")
                End If
            End If

            Dim strSQL As String

            ' All links are removed first and recreated from ListeRegleConservation after the
            ' UPDATE, so the list becomes the complete set. For example, links {4, 5} with a list
            ' of {5, 6} end as {5, 6}. The delete is rolled back with the rest when this call
            ' began the transaction.
            strSQL = "DELETE CODEREGLE WHERE IDCODECLASSIFICATION = @IDCodeClassification"
            cmd = MssqlCommun.CreateMssqlTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(cmd)
            MssqlCommun.AddParamToCommand(cmd, "IDCodeClassification", SqlDbType.BigInt, objCodeClassification.ID)
            cmd.ExecuteNonQuery()

            ' CREELE and CREEPAR are left out, so an update keeps the original creation date and
            ' author.
            strSQL = "UPDATE CODECLASSIFICATION SET "
            strSQL += "IDPARENT=@IDPARENT, "
            strSQL += "IDCONVENTION=@IDCONVENTION, "
            strSQL += "CODE=@CODE, "
            strSQL += "TITRE=@TITRE, "
            strSQL += "REMARQUE=@REMARQUE, "
            strSQL += "DESCRIPTEUR=@DESCRIPTEUR, "
            strSQL += "SPECIFIQUE=@SPECIFIQUE, "
            strSQL += "MODIFIELE=@Modifiele, "
            strSQL += "MODIFIEPAR=@ModifierPar, "
            strSQL += "INACTIVEDATE=@INACTIVEDATE, "
            strSQL += "APPROUVELE=@APPROUVELE, "
            strSQL += "TITRE_2=@titre_2, "
            strSQL += "REMARQUE_2=@remarque_2, "
            strSQL += "TYPE_INTERVENTION=@type_intervention "
            strSQL += "WHERE ID = @ID"

            cmd = MssqlCommun.CreateMssqlTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(cmd)
            With objCodeClassification
                MssqlCommun.AddParamToCommand(cmd, "IDPARENT", SqlDbType.BigInt, .IdCodeClassificationParent)
                MssqlCommun.AddParamToCommand(cmd, "IDCONVENTION", SqlDbType.BigInt, .IdConvention)
                MssqlCommun.AddParamToCommand(cmd, "CODE", SqlDbType.NVarChar, .Code)
                MssqlCommun.AddParamToCommand(cmd, "TITRE", SqlDbType.NVarChar, .Titre)

                If (.Remarque = Nothing) Then
                    MssqlCommun.AddParamToCommand(cmd, "REMARQUE", SqlDbType.NVarChar, "")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "REMARQUE", SqlDbType.NVarChar, .Remarque)
                End If

                If (.Descripteur = Nothing) Then
                    MssqlCommun.AddParamToCommand(cmd, "DESCRIPTEUR", SqlDbType.NVarChar, "")
                Else
                    MssqlCommun.AddParamToCommand(cmd, "DESCRIPTEUR", SqlDbType.NVarChar, .Descripteur)
                End If

                Dim str As String = "0"
                If (.Specifique) Then
                    str = "1"
                End If
                MssqlCommun.AddParamToCommand(cmd, "SPECIFIQUE", SqlDbType.NVarChar, str)
                ' Called before ModifieLe and ModifiePar are read into the parameters just below.
                .ModifyDateModifUserProperties()

                MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, .ModifieLe)
                MssqlCommun.AddParamToCommand(cmd, "ModifierPar", SqlDbType.VarChar, .ModifiePar)

                If (.InactiveDate = Nothing) Then
                    MssqlCommun.AddParamToCommand(cmd, "INACTIVEDATE", SqlDbType.DateTime, System.DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "INACTIVEDATE", SqlDbType.DateTime, .InactiveDate)
                End If

                If (.ApprobationDate = Nothing) Then
                    MssqlCommun.AddParamToCommand(cmd, "APPROUVELE", SqlDbType.DateTime, System.DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "APPROUVELE", SqlDbType.DateTime, .ApprobationDate)
                End If

                If String.IsNullOrEmpty(.Titre2) Then
                    MssqlCommun.AddParamToCommand(cmd, "titre_2", SqlDbType.NVarChar, System.DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "titre_2", SqlDbType.NVarChar, .Titre2)
                End If
                If String.IsNullOrEmpty(.Remarque2) Then
                    MssqlCommun.AddParamToCommand(cmd, "remarque_2", SqlDbType.NVarChar, System.DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "remarque_2", SqlDbType.NVarChar, .Remarque2)
                End If

                If String.IsNullOrEmpty(.TypeIntervention) Then
                    MssqlCommun.AddParamToCommand(cmd, "type_intervention", SqlDbType.NVarChar, System.DBNull.Value)
                Else
                    MssqlCommun.AddParamToCommand(cmd, "type_intervention", SqlDbType.NVarChar, .TypeIntervention)
                End If

                ' The WHERE key is the object's ID. An ID that matches no row updates nothing and
                ' raises no error, but the link rows for that ID are still deleted and reinserted.
                MssqlCommun.AddParamToCommand(cmd, "ID", SqlDbType.BigInt, .ID)
            End With
            cmd.ExecuteNonQuery()

            strSQL = "INSERT INTO CODEREGLE (IDCODECLASSIFICATION, IDREGLECONSERVATION) VALUES (@IDCODE, @IDREGLE)"

            For Each r As RegleConservation In objCodeClassification.ListeRegleConservation
                cmd = MssqlCommun.CreateMssqlTextCommand(strSQL, DataSourceConnection)
                Session.BindToTransaction(cmd)
                MssqlCommun.AddParamToCommand(cmd, "IDCODE", SqlDbType.BigInt, objCodeClassification.ID)
                MssqlCommun.AddParamToCommand(cmd, "IDREGLE", SqlDbType.BigInt, r.ID)

                cmd.ExecuteNonQuery()
            Next

            If commencedTransaction Then Session.CommitTransaction()

        Catch ex As RecordInexistantException
            If commencedTransaction Then Session.RollbackTransaction()
            Throw
        Catch ex As CodeClassificationValidationCodeExistantException
            If commencedTransaction Then Session.RollbackTransaction()
            Throw New CodeClassificationValidationCodeExistantException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "InsertCodeClassification") & ex.Message, ex)
        Catch ex As Exception
            m_logger.Error("Erreur lors de l'update d'un code de classification", ex)

            If commencedTransaction Then
                Session.RollbackTransaction()
            End If
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "UpdateCodeClassification") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Every command in the class uses the session's connection. CType throws InvalidCastException
    ''' if the session holds a connection that is not a SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Me.Session.Connection, SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Maps the current row by position, so the SELECT must list the seventeen columns in the order
    ''' of SQLFETCHCODE. Columns 0 to 4 (ID, parent, convention, code, title) are read with no null
    ''' check and must be non-null. Every string passes through BaseDAL.EncodeString.
    ''' </summary>
    Private Function CreateCodeFromDataReader(ByRef objReader As SqlDataReader) As CodeClassification

        Dim objCodeClass As New CodeClassification
        With objReader
            objCodeClass.ID = .GetInt64(0)
            objCodeClass.IdCodeClassificationParent = .GetInt64(1)
            objCodeClass.IdConvention = .GetInt64(2)
            objCodeClass.Code = BaseDAL.EncodeString(.GetString(3))
            objCodeClass.Titre = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objCodeClass.Remarque = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then objCodeClass.Descripteur = BaseDAL.EncodeString(.GetString(6))
            Dim str As String = "0"
            If Not .IsDBNull(7) Then
                str = BaseDAL.EncodeString(.GetString(7))
            End If
            ' A NULL SPECIFIQUE falls back to "0" and gives False. Any other value, not just "1",
            ' gives True.
            If str = "0" Then
                objCodeClass.Specifique = False
            Else
                objCodeClass.Specifique = True
            End If
            If Not .IsDBNull(8) Then objCodeClass.CreerLe = .GetDateTime(8)
            If Not .IsDBNull(9) Then objCodeClass.CreerPar = BaseDAL.EncodeString(.GetString(9))
            If Not .IsDBNull(10) Then objCodeClass.ModifieLe = .GetDateTime(10)
            If Not .IsDBNull(11) Then objCodeClass.ModifiePar = BaseDAL.EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then objCodeClass.InactiveDate = .GetDateTime(12)
            If Not .IsDBNull(13) Then objCodeClass.ApprobationDate = .GetDateTime(13)
            If Not .IsDBNull(14) Then objCodeClass.Titre2 = BaseDAL.EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then objCodeClass.Remarque2 = BaseDAL.EncodeString(.GetString(15))
            If Not .IsDBNull(16) Then objCodeClass.TypeIntervention = BaseDAL.EncodeString(.GetString(16))
        End With

        Return objCodeClass
    End Function

    ''' <summary>
    ''' Returns the retention rules linked to one code through CODEREGLE. A rule appears once per
    ''' administrative-unit group row, so it can appear more than once.
    ''' </summary>
    Public Function FetchReglesAssociees(ByVal CodeClassificationID As Long) As RegleConservationList Implements ICodeClassificationDAL.FetchReglesAssociees

        Dim objList As New RegleConservationList
        Dim objCommand As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = MssqlCodeClassificationDAL.SQLFETCHREGLE

        MssqlCommun.AddParamToCommand(objCommand, "IDCodeClassification", SqlDbType.BigInt, CodeClassificationID)

        Try
            objReader = objCommand.ExecuteReader()
            While objReader.Read
                objList.Add(CreateRegleConservationFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur lecture des regles", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "FetchRegles") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then
                objCommand.Dispose()
            End If
            If Not objReader Is Nothing Then
                ' The reader is closed after the command is disposed. Disposing the command does
                ' not close an open reader.
                If Not objReader.IsClosed Then objReader.Close()
            End If
        End Try

        Return objList
    End Function

    ''' <summary>
    ''' Maps the 85 columns of SQLFETCHREGLE by index into a RegleConservation and its nested copy
    ''' objects. The index order must follow the SELECT exactly.
    ''' </summary>
    Private Function CreateRegleConservationFromDataReader(ByRef objReader As SqlDataReader) As RegleConservation

        Dim R As New RegleConservation
        With objReader
            R.ID = .GetInt64(0)
            R.IdConvention = .GetInt64(1)
            If Not .IsDBNull(2) Then R.Code = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then R.Titre = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then R.Remarque = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then R.Descripteur = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then R.NumeroCalendrier = BaseDAL.EncodeString(.GetString(6))
            If Not .IsDBNull(7) Then R.DateApprobation = .GetDateTime(7)
            ' Columns 8 (ESSENTIEL), 27 (SPECIFIQUE) and 58 (CONFIDENTIEL) are read with no null
            ' check, so they must be non-null. SetBooleanFromChar turns their text into the
            ' Boolean.
            R.IsEssentiel = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(8)))
            If Not .IsDBNull(9) Then R.ExemplairePrimaire.IDDelaisActif = .GetInt64(9)
            If Not .IsDBNull(10) Then R.ExemplairePrimaire.IDSupportActif1 = .GetInt64(10)
            ' Supports 2 and 3 sit at the end of the SELECT, at 28 to 39, apart from support 1.
            ' That is why each block of this mapping jumps between low and high indices.
            If Not .IsDBNull(28) Then R.ExemplairePrimaire.IDSupportActif2 = .GetInt64(28)
            If Not .IsDBNull(29) Then R.ExemplairePrimaire.IDSupportActif3 = .GetInt64(29)

            If Not .IsDBNull(11) Then R.ExemplairePrimaire.RemarqueActif = BaseDAL.EncodeString(.GetString(11))
            If Not .IsDBNull(12) Then R.ExemplairePrimaire.IDDelaisSemiActif = .GetInt64(12)
            If Not .IsDBNull(13) Then R.ExemplairePrimaire.IDSupportSemiActif1 = .GetInt64(13)
            If Not .IsDBNull(30) Then R.ExemplairePrimaire.IDSupportSemiActif2 = .GetInt64(30)
            If Not .IsDBNull(31) Then R.ExemplairePrimaire.IDSupportSemiActif3 = .GetInt64(31)

            If Not .IsDBNull(14) Then R.ExemplairePrimaire.RemarqueSemiActif = BaseDAL.EncodeString(.GetString(14))
            If Not .IsDBNull(15) Then R.ExemplairePrimaire.IDDelaisInactif = .GetInt64(15)
            If Not .IsDBNull(16) Then R.ExemplairePrimaire.IDSupportInactif1 = .GetInt64(16)
            If Not .IsDBNull(32) Then R.ExemplairePrimaire.IDSupportInactif2 = .GetInt64(32)
            If Not .IsDBNull(33) Then R.ExemplairePrimaire.IDSupportInactif3 = .GetInt64(33)

            If Not .IsDBNull(17) Then R.ExemplairePrimaire.RemarqueInactif = BaseDAL.EncodeString(.GetString(17))
            If Not .IsDBNull(18) Then R.ExemplaireSecondaire.IDDelaisActif = .GetInt64(18)
            If Not .IsDBNull(19) Then R.ExemplaireSecondaire.IDSupportActif1 = .GetInt64(19)
            If Not .IsDBNull(34) Then R.ExemplaireSecondaire.IDSupportActif2 = .GetInt64(34)
            If Not .IsDBNull(35) Then R.ExemplaireSecondaire.IDSupportActif3 = .GetInt64(35)

            If Not .IsDBNull(20) Then R.ExemplaireSecondaire.RemarqueActif = BaseDAL.EncodeString(.GetString(20))
            If Not .IsDBNull(21) Then R.ExemplaireSecondaire.IDDelaisSemiActif = .GetInt64(21)
            If Not .IsDBNull(22) Then R.ExemplaireSecondaire.IDSupportSemiActif1 = .GetInt64(22)
            If Not .IsDBNull(36) Then R.ExemplaireSecondaire.IDSupportSemiActif2 = .GetInt64(36)
            If Not .IsDBNull(37) Then R.ExemplaireSecondaire.IDSupportSemiActif3 = .GetInt64(37)
            If Not .IsDBNull(23) Then R.ExemplaireSecondaire.RemarqueSemiActif = BaseDAL.EncodeString(.GetString(23))
            If Not .IsDBNull(24) Then R.ExemplaireSecondaire.IDDelaisInactif = .GetInt64(24)
            If Not .IsDBNull(25) Then R.ExemplaireSecondaire.IDSupportInactif1 = .GetInt64(25)
            If Not .IsDBNull(38) Then R.ExemplaireSecondaire.IDSupportInactif2 = .GetInt64(38)
            If Not .IsDBNull(39) Then R.ExemplaireSecondaire.IDSupportInactif3 = .GetInt64(39)
            If Not .IsDBNull(26) Then R.ExemplaireSecondaire.RemarqueInactif = BaseDAL.EncodeString(.GetString(26))
            R.Specifique = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(27)))
            If Not .IsDBNull(40) Then R.CreerLe = .GetDateTime(40)
            If Not .IsDBNull(41) Then R.CreerPar = BaseDAL.EncodeString(.GetString(41))
            If Not .IsDBNull(42) Then R.ModifieLe = .GetDateTime(42)
            If Not .IsDBNull(43) Then R.ModifiePar = BaseDAL.EncodeString(.GetString(43))
            If Not .IsDBNull(44) Then R.InactiveDate = .GetDateTime(44)
            If Not .IsDBNull(45) Then R.BanqueDonnee = BaseDAL.EncodeString(.GetString(45))
            If Not .IsDBNull(46) Then R.SystemeInfo = BaseDAL.EncodeString(.GetString(46))
            If Not .IsDBNull(47) Then R.NoAnnexe = BaseDAL.EncodeString(.GetString(47))
            If Not .IsDBNull(48) Then R.TypeDocument = BaseDAL.EncodeString(.GetString(48))
            If Not .IsDBNull(49) Then R.FLR = BaseDAL.EncodeString(.GetString(49))
            If Not .IsDBNull(50) Then R.ApplyParamRulerCalDates = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(50)))
            ' These calendar columns come as text and are parsed by CInt. For example, "30" gives
            ' 30, while non-numeric text throws, which ends the whole read as a DALException.
            If Not .IsDBNull(51) Then R.CalCalDatPhyASA = CInt(BaseDAL.EncodeString(.GetString(51)))
            If Not .IsDBNull(52) Then R.CalCalDatPhySAI = CInt(BaseDAL.EncodeString(.GetString(52)))
            If Not .IsDBNull(53) Then R.CalCalDatElectASA = CInt(BaseDAL.EncodeString(.GetString(53)))
            If Not .IsDBNull(54) Then R.CalCalDatElectSAI = CInt(BaseDAL.EncodeString(.GetString(54)))
            ' Convert.ToInt32 on a Decimal rounds to the nearest integer and sends halves to the
            ' even neighbour. For example, 2.5 gives 2 and 3.5 gives 4.
            If Not .IsDBNull(55) Then R.GenDureeConservation = Convert.ToInt32(.GetDecimal(55))
            If Not .IsDBNull(56) Then R.Recueil = BaseDAL.EncodeString(.GetString(56))
            If Not .IsDBNull(57) Then R.RegleRecueil = BaseDAL.EncodeString(.GetString(57))

            R.IsConfidential = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(58)))
            ' The digital copies have a single support per stage, so only one support ID is read
            ' for each, with no 2 or 3 columns.
            If Not .IsDBNull(59) Then R.ExemplaireNumeriquePrimaire.IDDelaisActif = .GetInt64(59)
            If Not .IsDBNull(60) Then R.ExemplaireNumeriquePrimaire.IDSupportActif1 = .GetInt64(60)
            If Not .IsDBNull(61) Then R.ExemplaireNumeriquePrimaire.RemarqueActif = BaseDAL.EncodeString(.GetString(61))
            If Not .IsDBNull(62) Then R.ExemplaireNumeriquePrimaire.IDDelaisSemiActif = .GetInt64(62)
            If Not .IsDBNull(63) Then R.ExemplaireNumeriquePrimaire.IDSupportSemiActif1 = .GetInt64(63)
            If Not .IsDBNull(64) Then R.ExemplaireNumeriquePrimaire.RemarqueSemiActif = BaseDAL.EncodeString(.GetString(64))
            If Not .IsDBNull(65) Then R.ExemplaireNumeriquePrimaire.IDDelaisInactif = .GetInt64(65)
            If Not .IsDBNull(66) Then R.ExemplaireNumeriquePrimaire.IDSupportInactif1 = .GetInt64(66)
            If Not .IsDBNull(67) Then R.ExemplaireNumeriquePrimaire.RemarqueInactif = BaseDAL.EncodeString(.GetString(67))
            If Not .IsDBNull(68) Then R.ExemplaireNumeriqueSecondaire.IDDelaisActif = .GetInt64(68)
            If Not .IsDBNull(69) Then R.ExemplaireNumeriqueSecondaire.IDSupportActif1 = .GetInt64(69)
            If Not .IsDBNull(70) Then R.ExemplaireNumeriqueSecondaire.RemarqueActif = BaseDAL.EncodeString(.GetString(70))
            If Not .IsDBNull(71) Then R.ExemplaireNumeriqueSecondaire.IDDelaisSemiActif = .GetInt64(71)
            If Not .IsDBNull(72) Then R.ExemplaireNumeriqueSecondaire.IDSupportSemiActif1 = .GetInt64(72)
            If Not .IsDBNull(73) Then R.ExemplaireNumeriqueSecondaire.RemarqueSemiActif = BaseDAL.EncodeString(.GetString(73))
            If Not .IsDBNull(74) Then R.ExemplaireNumeriqueSecondaire.IDDelaisInactif = .GetInt64(74)
            If Not .IsDBNull(75) Then R.ExemplaireNumeriqueSecondaire.IDSupportInactif1 = .GetInt64(75)
            If Not .IsDBNull(76) Then R.ExemplaireNumeriqueSecondaire.RemarqueInactif = BaseDAL.EncodeString(.GetString(76))
            If Not .IsDBNull(77) Then R.RemarqueGenerale = BaseDAL.EncodeString(.GetString(77))
            ' NULL when the LEFT OUTER JOIN found no group row for the rule, in which case
            ' GroupeUniteAdmId keeps its default.
            If Not .IsDBNull(78) Then R.GroupeUniteAdmId = .GetInt64(78)


            If Not .IsDBNull(79) Then R.CalCalDatObj365ASA = CInt(BaseDAL.EncodeString(.GetString(79)))
            If Not .IsDBNull(80) Then R.CalCalDatObj365SAI = CInt(BaseDAL.EncodeString(.GetString(80)))

            If Not .IsDBNull(81) Then R.TitreRecueil = BaseDAL.EncodeString(.GetString(81))
            If Not .IsDBNull(82) Then R.RecueilManuel = SetBooleanFromChar(BaseDAL.EncodeString(.GetString(82)))
            If Not .IsDBNull(83) Then R.IdRegleRecueil = .GetInt64(83)
            If Not .IsDBNull(84) Then R.IdRecueil = .GetInt64(84)

        End With

        Return R
    End Function


    ''' <summary>
    ''' Returns True when the rule is linked to at least one code. codeClassification is always
    ''' reset to an empty string and filled only when there is exactly one link.
    ''' </summary>
    Public Function IsAssociateToClassificationPlan(ByVal IDRegle As Long, ByRef codeClassification As String) As Boolean Implements ICodeClassificationDAL.IsAssociateToClassificationPlan
        Dim res As Boolean = False
        Dim objCommand As SqlCommand = Nothing

        Try
            objCommand = MssqlCommun.CreateMssqlTextCommand("select count(*) as nbr from coderegle where idregleconservation = @IDRegle", DataSourceConnection)
            Session.BindToTransaction(objCommand)
            MssqlCommun.AddParamToCommand(objCommand, "IDRegle", SqlDbType.BigInt, IDRegle)

            Dim n As Integer = CType(objCommand.ExecuteScalar(), Integer)

            If n > 0 Then res = True

            codeClassification = String.Empty

            ' The code name is looked up only for exactly one link. For example, a rule linked to
            ' three codes returns True with an empty string.
            If n = 1 Then
                objCommand = MssqlCommun.CreateMssqlTextCommand("select C.code from coderegle, codeclassification C where C.id = coderegle.idcodeclassification and coderegle.idregleconservation = @IDRegle", DataSourceConnection)
                Session.BindToTransaction(objCommand)
                MssqlCommun.AddParamToCommand(objCommand, "IDRegle", SqlDbType.BigInt, IDRegle)
                ' ExecuteScalar takes the first column of the first row. With exactly one link,
                ' that is the single code.
                codeClassification = CType(objCommand.ExecuteScalar(), String)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'IsAssociateToClassificationPlan'", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "IsAssociateToClassificationPlan") & ex.Message, ex)
        Finally
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Returns the distinct codes between fromCode and toCode inclusive, optionally limited to some
    ''' conventions. There is no ORDER BY, so the order of the results is not fixed.
    ''' </summary>
    Public Function GetIntervalCodeClass(ByVal fromCode As String, ByVal toCode As String, ByVal idConvList As List(Of Long)) As List(Of String) Implements ICodeClassificationDAL.GetIntervalCodeClass
        Dim objList As New List(Of String)
        Dim cmd As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        cmd = New SqlCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(cmd)

        ' BETWEEN is inclusive at both ends and compares as text under the column collation. For
        ' example, "10" to "20" also takes "105", which sorts between them.
        cmd.CommandText = "SELECT DISTINCT CODE FROM CODECLASSIFICATION WHERE CODE between @fromCode and @toCode"

        If String.IsNullOrEmpty(fromCode) Then
            fromCode = String.Empty
        End If

        If String.IsNullOrEmpty(toCode) Then
            ' An empty upper bound is replaced by this long run of Z, so the range is open-ended
            ' for codes that sort below it.
            toCode = "ZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZZ"
        End If

        MssqlCommun.AddParamToCommand(cmd, "fromCode", SqlDbType.NVarChar, fromCode)
        MssqlCommun.AddParamToCommand(cmd, "toCode", SqlDbType.NVarChar, toCode)

        ' Builds the IN list from Long values. For example, {3, 8} becomes ",3,8", and removing
        ' the first comma gives "3,8". An empty list adds no filter and searches every convention.
        If idConvList.Count > 0 Then
            Dim sb As New StringBuilder
            For Each idConv As Long In idConvList
                sb.Append("," + idConv.ToString())
            Next
            sb.Remove(0, 1)
            cmd.CommandText += " and idConvention in (" + sb.ToString() + ")"
        End If

        Try
            objReader = cmd.ExecuteReader()
            While objReader.Read
                objList.Add(BaseDAL.EncodeString(objReader.GetString(0)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur D'executeNonQuery", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "GetIntervalCodeClass") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return objList
    End Function


    ''' <summary>
    ''' Finds a code by its exact text in one convention. It returns Nothing when there is no match,
    ''' unlike FetchCodeClassification, which throws, and it maps only the first row when several
    ''' match.
    ''' </summary>
    Public Function GetIdCodeClassification(ByVal CodeClass As String, ByVal idConvention As Long, ByVal ExclureSpecifique As Boolean) As CodeClassification Implements ICodeClassificationDAL.GetIdCodeClassification
        Dim objCodeClass As CodeClassification = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        cmd = New SqlCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,  "
        cmd.CommandText += "CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, APPROUVELE, TITRE_2, REMARQUE_2, TYPE_INTERVENTION "
        cmd.CommandText += "FROM CODECLASSIFICATION WHERE CODE = @CodeClass AND IDCONVENTION = @IdConvention"

        MssqlCommun.AddParamToCommand(cmd, "CodeClass", SqlDbType.NVarChar, CodeClass)
        MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.NVarChar, idConvention)

        If ExclureSpecifique Then
            cmd.CommandText += " AND SPECIFIQUE = '0'"
        End If

        Try
            ' With SingleRow only the first row is read. If both a specific and a non-specific row
            ' share the code, which one is returned depends on the server's row order.
            objReader = cmd.ExecuteReader(System.Data.CommandBehavior.SingleRow)
            If objReader.Read Then
                objCodeClass = CreateCodeFromDataReader(objReader)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur executeNonQuery", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "GetIdCodeClassification") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return objCodeClass
    End Function

    ''' <summary>
    ''' Prefix search on one column, limited to active, non-specific codes. idConvention 0 searches
    ''' every convention.
    ''' </summary>
    Public Function GetCodeClassBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SortableBindingList(Of CodeClassification) Implements ICodeClassificationDAL.GetCodeClassBy
        Dim cmd As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing
        Dim list As New SortableBindingList(Of CodeClassification)

        Try
            cmd = New SqlCommand
            cmd.Connection = Me.DataSourceConnection
            cmd.CommandType = CommandType.Text
            Session.BindToTransaction(cmd)

            cmd.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,  "
            cmd.CommandText += "CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, APPROUVELE, TITRE_2, REMARQUE_2, TYPE_INTERVENTION "
            ' French_CI_AI compares without regard to case or accents, so "ecole" also matches
            ' "École".
            cmd.CommandText += "FROM CODECLASSIFICATION where lower(Code) like @textSearch COLLATE French_CI_AI"

            ' The column is chosen by rewriting the base text. Any typeSearch not listed here
            ' keeps the search on Code.
            If typeSearch = "Descripteur" Then
                cmd.CommandText = cmd.CommandText.Replace("lower(Code)", "lower(Descripteur)")
            ElseIf typeSearch = "Titre" Then
                cmd.CommandText = cmd.CommandText.Replace("lower(Code)", "lower(titre)")
            ElseIf typeSearch = "Remarque" Then
                cmd.CommandText = cmd.CommandText.Replace("lower(Code)", "lower(Remarque)")
            ElseIf typeSearch = "Inactif" Then
                cmd.CommandText = cmd.CommandText.Replace("lower(Code)", "lower(Inactif)")
            End If

            ' A % is appended unless the text already ends with one, so "ab" becomes "ab%" and
            ' matches codes starting with ab, and an empty text becomes "%".
            If textSearch.Length = 0 OrElse textSearch.Chars(textSearch.Length - 1) <> "%" Then
                MssqlCommun.AddParamToCommand(cmd, "textSearch", SqlDbType.NVarChar, textSearch.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(cmd, "textSearch", SqlDbType.NVarChar, textSearch.ToLower())
            End If

            ' The AND clauses append cleanly because the base text already ends in a WHERE
            ' condition.
            If idConvention <> 0 Then
                cmd.CommandText += " AND IDCONVENTION = @IdConvention"
                MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.BigInt, idConvention)
            End If
            cmd.CommandText += " AND SPECIFIQUE = '0'"

            ' Only codes with no inactive date, or one not yet passed by the server clock, are
            ' returned.
            cmd.CommandText += " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= GetDate())"

            objReader = cmd.ExecuteReader()
            While objReader.Read
                list.Add(CreateCodeFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            ' Unlike the other methods, the message is not prefixed with ERRORMESSAGE, so callers
            ' see the provider's text alone.
            Throw New DALException(ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return list
    End Function

    ''' <summary>
    ''' Returns active, non-specific codes ordered by CODE. IDConvention 0 drops the convention
    ''' filter and returns codes from every convention.
    ''' </summary>
    Public Function GetCodeClassList(ByVal IDConvention As Long) As CodeClassificationList Implements ICodeClassificationDAL.GetCodeClassList
        Dim objList As New CodeClassificationList
        Dim objCommand As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        objCommand = New SqlCommand
        objCommand.CommandType = CommandType.Text
        objCommand.Connection = Me.DataSourceConnection
        Session.BindToTransaction(objCommand)

        objCommand.CommandText = "SELECT ID, IDPARENT, IDCONVENTION, CODE, TITRE, REMARQUE, DESCRIPTEUR, SPECIFIQUE, CREELE,  "
        objCommand.CommandText += "CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, APPROUVELE, TITRE_2, REMARQUE_2, TYPE_INTERVENTION "
        objCommand.CommandText += "FROM CODECLASSIFICATION WHERE SPECIFIQUE = '0'"
        If (IDConvention <> 0) Then
            objCommand.CommandText += " AND IDCONVENTION = @IDConvention"
            MssqlCommun.AddParamToCommand(objCommand, "IDConvention", SqlDbType.BigInt, IDConvention)
        End If

        objCommand.CommandText += " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= GetDate())"
        objCommand.CommandText += " order by CODE"

        Try
            objReader = objCommand.ExecuteReader()
            Dim objCode As CodeClassification = Nothing
            While objReader.Read
                objCode = CreateCodeFromDataReader(objReader)
                objList.Add(objCode)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur FetchCodeClassificationList", ex)
            Throw New DALException(String.Format(MssqlCodeClassificationDAL.ERRORMESSAGE, "FetchCodeClassificationList") & ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not objCommand Is Nothing Then objCommand.Dispose()
        End Try
        Return objList
    End Function

    ''' <summary>
    ''' Contains-search over one or two columns chosen by typeSearch, limited to active,
    ''' non-specific codes. idconvention 0 searches every convention.
    ''' </summary>
    Public Function GetCodeClassListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idconvention As Long) As CodeClassificationList Implements ICodeClassificationDAL.GetCodeClassListBy
        Dim cmd As SqlCommand = Nothing
        Dim objReader As SqlDataReader = Nothing

        Dim list As New CodeClassificationList
        Try
            cmd = New SqlCommand
            cmd.Connection = Me.DataSourceConnection
            cmd.CommandType = CommandType.Text
            Session.BindToTransaction(cmd)

            cmd.CommandText = SQLFETCHCODE

            ' The OR pairs are wrapped in parentheses so the AND filters added later apply to both
            ' alternatives. Without them, AND would bind tighter and the second alternative would
            ' escape those filters. One @textSearch parameter serves both uses. Any unknown
            ' typeSearch searches Code.
            Select Case (typeSearch)
                Case "ByCodeTitre"
                    cmd.CommandText += " WHERE (LOWER(Code) LIKE @textSearch OR LOWER(Titre) LIKE @textSearch) "
                Case "ByRemarque"
                    cmd.CommandText += " WHERE LOWER(Remarque) LIKE @textSearch"
                Case "ByDescripteur"
                    cmd.CommandText += " WHERE LOWER(Descripteur) LIKE @textSearch"
                Case "ByRemarqueDescripteur"
                    cmd.CommandText += " WHERE (LOWER(Remarque) LIKE @textSearch OR LOWER(Descripteur) LIKE @textSearch) "
                Case Else
                    cmd.CommandText += " WHERE LOWER(Code) LIKE @textSearch"
            End Select

            ' An empty text becomes "%%", which matches every code.
            If textSearch.Length = 0 OrElse textSearch.Chars(textSearch.Length - 1) <> "%" Then
                ' Wraps the text on both sides. For example, "ab" becomes "%ab%" and matches codes
                ' containing ab anywhere, while a text already ending in % is used as is, for
                ' example "ab%" for a prefix match.
                MssqlCommun.AddParamToCommand(cmd, "textSearch", SqlDbType.NVarChar, "%" & textSearch.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(cmd, "textSearch", SqlDbType.NVarChar, textSearch.ToLower())
            End If

            If idconvention <> 0 Then
                cmd.CommandText += " AND IDCONVENTION = @IdConvention"
                MssqlCommun.AddParamToCommand(cmd, "IdConvention", SqlDbType.BigInt, idconvention)
            End If

            ' Appended after the WHERE built above, so these filters always apply, whatever search
            ' type was chosen.
            cmd.CommandText += " AND SPECIFIQUE = '0'"
            cmd.CommandText += " AND (INACTIVEDATE IS NULL OR INACTIVEDATE >= GetDate())"

            objReader = cmd.ExecuteReader()
            While objReader.Read
                list.Add(CreateCodeFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
                objReader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        Return list
    End Function

End Class
