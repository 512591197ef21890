' Stores and reads rows of the Oracle SUPPORT table on behalf of the ISupportDAL contract, using
' the connection and transaction of the DALSession inherited from BaseDAL. Each public method
' builds a parameterised OracleCommand on DataSourceConnection and binds it to the session
' transaction before running it. Rows are turned into Support objects by
' CreateSupportFromDataReader, which depends on the shared column order ID, CODE, DESCRIPTION,
' CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TYPE. Writes start and finish their own transaction only
' when the session has none open, and failures are logged and rethrown as DALException.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client

#Region " OracleSupportDAL "

''' <summary>
''' Classe permettant de gérer les opérations de base de donnée sur la table Support
''' </summary>
''' <remarks>        
'''     <revision>
'''         <version>1.3.4</version>
'''         <date>20/12/2007</date>
'''         <action>Création</action>
'''     </revision>
'''</remarks>
Public Class OracleSupportDAL

    Inherits BaseDAL
    Implements ISupportDAL

    '*************************************************
    '*                 Constantes                    *
    '*************************************************       
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Base query without a WHERE clause; FetchSupportList runs it as is and FetchSupportListBy
    ''' appends its filter to it. Its column order must match the indexes read in
    ''' CreateSupportFromDataReader.
    ''' </summary>
    Private Const SQLFETCHSUPPORT As String = "SELECT ID, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR,TYPE FROM SUPPORT"

    '*************************************************
    '*                 Champs Privés                 *
    '*************************************************
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#Region " Synchrone "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Supprimer un support
    ''' </summary>
    ''' <param name="IdSupport">id du support à supprimer</param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    '''     [27/07/2006]   Creation
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Sub DeleteSupport(ByVal IdSupport As Long) Implements ISupportDAL.DeleteSupport
        ' Records whether this call opened the transaction, so that only that case is committed or
        ' rolled back here; a transaction the caller opened is left for the caller to finish.
        Dim IsLocalTransaction As Boolean = False
        'Si la session n'a pas démarré de transaction
        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            IsLocalTransaction = True
            Me.Session.BeginTransaction()
        End If
        Dim CmdDeleteFolder As OracleCommand = Nothing
        Try
            CmdDeleteFolder = New OracleCommand
            With CmdDeleteFolder
                .CommandType = CommandType.Text
                .Connection = Me.DataSourceConnection
                ' Binding is done after the connection is set so the command takes part in
                ' whatever transaction the session holds, local or inherited.
                Me.Session.BindToTransaction(CmdDeleteFolder)
                .CommandText = "DELETE SUPPORT WHERE id = :ID"
                OracleCommon.AddParamToCommand(CmdDeleteFolder, "ID", OracleDbType.Int64, IdSupport)
            End With

            ' Deleting an ID that has no row affects zero rows and raises no error; callers that
            ' need to know should check with FetchSupport first, and CanDeleteSupport to see
            ' whether the support is still referenced.
            CmdDeleteFolder.ExecuteNonQuery()

            'Si la transaction peut et qu'est démarré
            If (IsLocalTransaction) Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' The rollback happens before logging and wrapping, so a local transaction is never
            ' left open after a failed delete.
            If (IsLocalTransaction) Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteSupport'", ex)
            ' The original exception is kept as the inner exception and its message is appended to
            ' the formatted text, for example "...execute the 'DeleteSupport' command on the
            ' Oracle data source: " followed by the Oracle message.
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteSupport") + ex.Message, ex)
        Finally
            If (CmdDeleteFolder IsNot Nothing) Then CmdDeleteFolder.Dispose()
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Charger un support à partir de l'id
    ''' </summary>
    ''' <param name="IdSupport">id du support à charger</param>
    ''' <returns>le support charger</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    '''     [27/07/2006]   Creation
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function FetchSupport(ByVal IdSupport As Long) As Support Implements ISupportDAL.FetchSupport
        ' Reads need no transaction of their own; they only join the session transaction if one is
        ' open, so they can see rows written earlier in it.
        Dim CmdFetchSupport As OracleCommand = Nothing
        Dim readerGetSupport As OracleDataReader = Nothing

        ' The command is built outside the Try block, so an error while building or binding it
        ' reaches the caller as is, without being logged or wrapped in DALException.
        CmdFetchSupport = New OracleCommand

        With CmdFetchSupport
            .CommandType = CommandType.Text
            .Connection = Me.DataSourceConnection

            Me.Session.BindToTransaction(CmdFetchSupport)
            .CommandText = "SELECT ID, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR,TYPE FROM SUPPORT WHERE ID = :ID"
            OracleCommon.AddParamToCommand(CmdFetchSupport, "ID", OracleDbType.Int64, IdSupport)
        End With

        Try

            ' SingleRow asks the provider for at most one row; since ID is the lookup key, one row
            ' or none is expected.
            readerGetSupport = CmdFetchSupport.ExecuteReader(CommandBehavior.SingleRow)

            If (readerGetSupport.Read()) Then
                Return CreateSupportFromDataReader(readerGetSupport)
            Else
                ' A missing ID is reported with RecordInexistantException rather than by returning
                ' Nothing, so callers must catch it to treat "not found" as a normal case.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au support ID #" & IdSupport)
            End If

        Catch ex2 As RecordInexistantException
            ' The not-found exception is rethrown untouched so it is not caught by the general
            ' handler below and turned into a DALException; callers can still tell "no such
            ' support" from a database failure.
            Throw
        Catch ex As Exception
            m_logger.Error("Aucun enregistrement ne correspond au support ID #" & IdSupport)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSupport") + ex.Message, ex)
        Finally
            If Not readerGetSupport Is Nothing Then
                If Not readerGetSupport.IsClosed Then
                    readerGetSupport.Close()
                    readerGetSupport.Dispose()
                End If
            End If
            ' The command is disposed on every path, including the early Return from inside the
            ' Try, because Finally runs before the function actually returns.
            If (CmdFetchSupport IsNot Nothing) Then CmdFetchSupport.Dispose()
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' charger un support à partir de son code
    ''' </summary>
    ''' <param name="CodeSupport">code du support à rechercher</param>
    ''' <returns>le support trouvé</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    '''     [27/07/2006]   Creation
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function FetchSupport(ByVal CodeSupport As String) As Support Implements ISupportDAL.FetchSupport
        ' Same flow as the ID overload, but the lookup is an exact, case-sensitive comparison on
        ' CODE; for a case-insensitive prefix search use FetchSupportListBy with "CODE".
        Dim CmdFetchSupport As OracleCommand = Nothing
        Dim readerGetSupport As OracleDataReader = Nothing

        CmdFetchSupport = New OracleCommand

        With CmdFetchSupport
            .CommandType = CommandType.Text
            .Connection = Me.DataSourceConnection

            Me.Session.BindToTransaction(CmdFetchSupport)
            .CommandText = "SELECT ID, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR,TYPE FROM SUPPORT WHERE CODE = :CodeSupport"
            OracleCommon.AddParamToCommand(CmdFetchSupport, "CodeSupport", OracleDbType.Varchar2, CodeSupport)
        End With

        Try

            ' If several rows share the same CODE, only the first one the database returns is read
            ' and the rest are ignored.
            readerGetSupport = CmdFetchSupport.ExecuteReader(CommandBehavior.SingleRow)

            If (readerGetSupport.Read()) Then
                Return CreateSupportFromDataReader(readerGetSupport)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au support Code #" + CodeSupport)
            End If

        Catch ex2 As RecordInexistantException
            ' Kept apart from the general handler so a missing code surfaces as
            ' RecordInexistantException rather than DALException.
            Throw 'Si RecordInexistantException, on la renvoie
        Catch ex As Exception
            m_logger.Error("Aucun enregistrement ne correspond au support Code #" + CodeSupport)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSupport") + ex.Message, ex)
        Finally
            If Not readerGetSupport Is Nothing Then
                If Not readerGetSupport.IsClosed Then
                    readerGetSupport.Close()
                    readerGetSupport.Dispose()
                End If
            End If
            If (CmdFetchSupport IsNot Nothing) Then CmdFetchSupport.Dispose()
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Récupérer tous les supports
    ''' </summary>
    ''' <returns>liste des supports</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    '''     [27/07/2006]   Creation
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function FetchSupportList() As SupportList Implements ISupportDAL.FetchSupportList
        ' The list is created before the query, so a table with no rows yields an empty list and
        ' never Nothing.
        Dim theSupportList As New SupportList()
        Dim CmdFetchSupport As OracleCommand = Nothing
        Dim readerGetSupportList As OracleDataReader = Nothing

        CmdFetchSupport = New OracleCommand

        With CmdFetchSupport
            .CommandType = CommandType.Text
            .Connection = Me.DataSourceConnection

            Me.Session.BindToTransaction(CmdFetchSupport)
            .CommandText = SQLFETCHSUPPORT
        End With

        Try

            readerGetSupportList = CmdFetchSupport.ExecuteReader()
            ' Each row is mapped and added in the order the database returns it; the query has no
            ' ORDER BY, so that order is not guaranteed.
            While (readerGetSupportList.Read())
                theSupportList.Add(Me.CreateSupportFromDataReader(readerGetSupportList))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSupportList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSupportList") + ex.Message, ex)
        Finally
            If Not readerGetSupportList Is Nothing Then
                If Not readerGetSupportList.IsClosed Then
                    readerGetSupportList.Close()
                    readerGetSupportList.Dispose()
                End If
            End If
            If (CmdFetchSupport IsNot Nothing) Then CmdFetchSupport.Dispose()
        End Try

        ' Reached only when no exception was thrown; on failure the caller gets a DALException and
        ' no partial list.
        Return theSupportList
    End Function
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Récupérer tous les supports physique
    ''' </summary>
    ''' <returns>liste des supports</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    '''     [01/03/2010]   Creation
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function FetchSupportListPhys() As SupportList Implements ISupportDAL.FetchSupportListPhys
        ' Same as FetchSupportList, restricted to rows whose TYPE column equals 1.
        Dim theSupportList As New SupportList()
        Dim CmdFetchSupport As OracleCommand = Nothing
        Dim readerGetSupportList As OracleDataReader = Nothing

        CmdFetchSupport = New OracleCommand

        With CmdFetchSupport
            .CommandType = CommandType.Text
            .Connection = Me.DataSourceConnection

            Me.Session.BindToTransaction(CmdFetchSupport)
            .CommandText = "SELECT ID, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR,TYPE FROM SUPPORT where TYPE=1"
        End With

        Try

            readerGetSupportList = CmdFetchSupport.ExecuteReader()
            While (readerGetSupportList.Read())
                theSupportList.Add(Me.CreateSupportFromDataReader(readerGetSupportList))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSupportListPhys'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSupportListPhys") + ex.Message, ex)
        Finally
            If Not readerGetSupportList Is Nothing Then
                If Not readerGetSupportList.IsClosed Then
                    readerGetSupportList.Close()
                    readerGetSupportList.Dispose()
                End If
            End If
            If (CmdFetchSupport IsNot Nothing) Then CmdFetchSupport.Dispose()
        End Try

        Return theSupportList
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Récupérer tous les supports numérique
    ''' </summary>
    ''' <returns>liste des supports</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    '''     [01/03/2010]   Creation
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function FetchSupportListNum() As SupportList Implements ISupportDAL.FetchSupportListNum
        ' Same as FetchSupportList, restricted to rows whose TYPE column equals 2.
        Dim theSupportList As New SupportList()
        Dim CmdFetchSupport As OracleCommand = Nothing
        Dim readerGetSupportList As OracleDataReader = Nothing

        CmdFetchSupport = New OracleCommand

        With CmdFetchSupport
            .CommandType = CommandType.Text
            .Connection = Me.DataSourceConnection

            Me.Session.BindToTransaction(CmdFetchSupport)
            .CommandText = "SELECT ID, CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR,TYPE FROM SUPPORT where TYPE=2"
        End With

        Try

            readerGetSupportList = CmdFetchSupport.ExecuteReader()
            While (readerGetSupportList.Read())
                theSupportList.Add(Me.CreateSupportFromDataReader(readerGetSupportList))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSupportListNum'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSupportListNum") + ex.Message, ex)
        Finally
            If Not readerGetSupportList Is Nothing Then
                If Not readerGetSupportList.IsClosed Then
                    readerGetSupportList.Close()
                    readerGetSupportList.Dispose()
                End If
            End If
            If (CmdFetchSupport IsNot Nothing) Then CmdFetchSupport.Dispose()
        End Try

        Return theSupportList
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Récupérer des supports en fonction d'un mot clé
    ''' </summary>
    ''' <param name="typeSearch">type de recherche</param>
    ''' <param name="textSearch">texte utilisé</param>
    ''' <returns>liste des supports</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    '''     [27/07/2006]   Creation
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function FetchSupportListBy(ByVal typeSearch As String, ByVal textSearch As String) As SupportList Implements ISupportDAL.FetchSupportListBy
        ' An empty list is returned when nothing matches the filter.
        Dim theSupportList As New SupportList()
        Dim CmdFetchSupport As OracleCommand = Nothing
        Dim readerGetSupportList As OracleDataReader = Nothing

        CmdFetchSupport = New OracleCommand

        With CmdFetchSupport
            .CommandType = CommandType.Text
            .Connection = Me.DataSourceConnection

            Me.Session.BindToTransaction(CmdFetchSupport)
            .CommandText = SQLFETCHSUPPORT

            ' typeSearch must be exactly "CODE", "DESCRIPTION" or "TYPE", with the same case; any
            ' other value adds no WHERE clause and no parameter, so the method then returns every
            ' support like FetchSupportList.
            If typeSearch = "CODE" Then
                .CommandText += " WHERE lower(CODE) like :textSearch"
            ElseIf typeSearch = "DESCRIPTION" Then
                .CommandText += " WHERE lower(DESCRIPTION) like :textSearch"
            ElseIf typeSearch = "TYPE" Then
                .CommandText += " WHERE TYPE = :textSearch"
            End If

            ' textSearch is used here, outside the Try. A Nothing value with a recognised
            ' typeSearch therefore throws before any logging or wrapping.
            If typeSearch = "CODE" OrElse typeSearch = "DESCRIPTION" OrElse typeSearch = "TYPE" Then
                ' For CODE and DESCRIPTION the search is a case-insensitive prefix match; TYPE
                ' is compared as given. "Abc" is sent as "abc%" and
                ' compared with lower(CODE) or lower(DESCRIPTION). A text that already ends in
                ' "%" is only lowercased. A "%" or "_" inside the text still acts as a
                ' wildcard.
                If Not textSearch.EndsWith("%") AndAlso typeSearch <> "TYPE" Then
                    OracleCommon.AddParamToCommand(CmdFetchSupport, "textSearch", OracleDbType.Varchar2, textSearch.ToLower + "%")
                Else
                    OracleCommon.AddParamToCommand(CmdFetchSupport, "textSearch", OracleDbType.Varchar2, textSearch.ToLower)
                End If

            End If

        End With

        Try

            ' The query runs with the filter and parameter chosen above; an unrecognised
            ' typeSearch reaches here with the unfiltered SQLFETCHSUPPORT text.
            readerGetSupportList = CmdFetchSupport.ExecuteReader()
            While (readerGetSupportList.Read())
                theSupportList.Add(Me.CreateSupportFromDataReader(readerGetSupportList))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FetchSupportListBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "FetchSupportListBy") + ex.Message, ex)
        Finally
            If Not readerGetSupportList Is Nothing Then
                If Not readerGetSupportList.IsClosed Then
                    readerGetSupportList.Close()
                    readerGetSupportList.Dispose()
                End If
            End If
            If (CmdFetchSupport IsNot Nothing) Then CmdFetchSupport.Dispose()
        End Try

        Return theSupportList
    End Function


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Créer un nouveau support dans la base de données
    ''' </summary>
    ''' <param name="NewSupport">Le support à créer</param>
    ''' <returns>Support: objet crée en base</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    '''     [27/07/2006]   Creation
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function InsertSupport(ByVal NewSupport As Support) As Support Implements ISupportDAL.InsertSupport
        ' Left False by default, which means "the caller owns the transaction" unless the check
        ' below opens a local one.
        Dim IsLocalTransaction As Boolean
        Dim CmdAddSupport As OracleCommand = Nothing

        'Si la session n'a pas démarré de transaction
        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            IsLocalTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            With NewSupport
                CmdAddSupport = New OracleCommand
                CmdAddSupport.CommandType = CommandType.Text
                CmdAddSupport.Connection = Me.DataSourceConnection
                Me.Session.BindToTransaction(CmdAddSupport)
                ' An anonymous PL/SQL block is used so the INSERT can return the ID the database
                ' gives the new row through RETURNING ... INTO, bound to the IDRETURN output
                ' parameter, in a single round trip without a second query.
                CmdAddSupport.CommandText = " DECLARE " & _
                               "IDRETURN NUMBER(16); " & _
                               "BEGIN " & _
                               "INSERT INTO Support " & _
                               "(CODE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TYPE ) " & _
                               "VALUES (:Code, :Description, :Creele, :CreePar, :Modifiele, :ModifiePar, :Type) " & _
                               "returning ID into :IDRETURN; " & _
                               "END; "
                ' Parameters are added in the same order as the placeholders appear in the block,
                ' so binding gives the same result whether the provider binds by position or by
                ' name.
                OracleCommon.AddParamToCommand(CmdAddSupport, "Code", OracleDbType.Varchar2, .Code)
                OracleCommon.AddParamToCommand(CmdAddSupport, "Description", OracleDbType.Varchar2, .Description)

                ' Must run before the four audit fields are bound, so that the values bound below
                ' are the creation and modification date and user it sets on the object, not
                ' earlier values.
                .ModifyDateCreeUserProperties()

                OracleCommon.AddParamToCommand(CmdAddSupport, "Creele", OracleDbType.TimeStamp, .CreerLe)
                OracleCommon.AddParamToCommand(CmdAddSupport, "CreePar", OracleDbType.Varchar2, .CreerPar)
                OracleCommon.AddParamToCommand(CmdAddSupport, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                OracleCommon.AddParamToCommand(CmdAddSupport, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                OracleCommon.AddParamToCommand(CmdAddSupport, "Type", OracleDbType.Int32, .TypeSupport)
                ' The output parameter is added last to match the position of :IDRETURN, which
                ' comes after the seven input placeholders in the block.
                Dim theparam As New OracleParameter
                theparam.OracleDbType = OracleDbType.Int64
                theparam.ParameterName = "IDRETURN"
                theparam.Direction = ParameterDirection.Output
                CmdAddSupport.Parameters.Add(theparam)
                CmdAddSupport.ExecuteNonQuery()
                ' The new ID is written back onto the object passed in. The value is read through
                ' ToString and parsed, so a value that is not a whole number makes Long.Parse
                ' throw, and that exception follows the same rollback-and-wrap path.
                .Id = Long.Parse(theparam.Value.ToString)
            End With

            'Si la transaction peut et qu'est démarré
            If (IsLocalTransaction) Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            'Si la transaction peut et qu'est démarré
            If (IsLocalTransaction) Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertSupport'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertSupport") + ex.Message, ex)
        Finally
            If CmdAddSupport IsNot Nothing Then CmdAddSupport.Dispose()
        End Try
        ' The same instance that was passed in is returned, now carrying its database ID; no new
        ' Support object is created.
        Return NewSupport
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Mettre à jour un support
    ''' </summary>
    ''' <param name="ObjSupport">Support: objet a modifier</param>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    '''     [27/07/2006]   Creation
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Sub UpdateSupport(ByVal ObjSupport As Support) Implements ISupportDAL.UpdateSupport
        Dim CmdUpdateSupport As OracleCommand = Nothing
        Dim IsLocalTransaction As Boolean
        'Si la session n'a pas démarré de transaction
        If (Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction) Then
            IsLocalTransaction = True
            Me.Session.BeginTransaction()
        End If

        Try
            CmdUpdateSupport = New OracleCommand
            With CmdUpdateSupport
                .CommandType = CommandType.Text
                .Connection = Me.DataSourceConnection
                Me.Session.BindToTransaction(CmdUpdateSupport)
                ' CREELE and CREEPAR are not in the SET list, so an update never changes the
                ' recorded creation date and creator.
                .CommandText = "UPDATE SUPPORT SET CODE=:Code, " & _
                                      "DESCRIPTION=:Description, " & _
                                      "MODIFIELE=:Modifiele, " & _
                                      "MODIFIEPAR=:ModifiePar, " & _
                                      "TYPE=:Type " & _
                                      "WHERE ID=:Id"
                ' Parameters follow the placeholder order, with :Id last, matching its position in
                ' the WHERE clause.
                OracleCommon.AddParamToCommand(CmdUpdateSupport, "Code", OracleDbType.Varchar2, ObjSupport.Code)
                OracleCommon.AddParamToCommand(CmdUpdateSupport, "Description", OracleDbType.Varchar2, ObjSupport.Description)

                ' Refreshes the modification date and user on the object before they are bound, so
                ' the row and the caller's object end up holding the same audit values.
                ObjSupport.ModifyDateModifUserProperties()

                OracleCommon.AddParamToCommand(CmdUpdateSupport, "Modifiele", OracleDbType.TimeStamp, ObjSupport.ModifieLe)
                OracleCommon.AddParamToCommand(CmdUpdateSupport, "ModifiePar", OracleDbType.Varchar2, ObjSupport.ModifiePar)
                OracleCommon.AddParamToCommand(CmdUpdateSupport, "Type", OracleDbType.Int32, ObjSupport.TypeSupport)
                OracleCommon.AddParamToCommand(CmdUpdateSupport, "Id", OracleDbType.Int64, ObjSupport.Id)
            End With
            ' An ID with no matching row updates zero rows and raises no error, so the call looks
            ' successful to the caller.
            CmdUpdateSupport.ExecuteNonQuery()
            'Si la transaction peut et qu'est démarré
            If (IsLocalTransaction) Then
                Me.Session.CommitTransaction()
            End If
        Catch ex As Exception
            'Si la transaction peut et qu'est démarré
            If (IsLocalTransaction) Then
                Me.Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateSupport'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateSupport") + ex.Message, ex)
        Finally
            If CmdUpdateSupport IsNot Nothing Then CmdUpdateSupport.Dispose()
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Vérifier si un support peut être supprimé
    ''' </summary>
    ''' <param name="IdSupport">l'identifiant du support</param>
    ''' <param name="objTitle">le titre du premier objet contenant le support</param>
    ''' <returns>True ou False</returns>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    '''     [27/07/2006]   Creation
    '''     [12/04/2012]  On renvoie le premier objet significatif contenant le support
    '''     Ajout paramètre ByRef pour avoir le titre de l'objet contenant le support 
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function CanDeleteSupport(ByVal IdSupport As Long, ByRef objTitle As String) As Boolean Implements ISupportDAL.CanDeleteSupport
        ' Starts as True: a support with no reference is deletable, and only a match found below
        ' turns it False.
        Dim bCanDelete As Boolean = True
        Dim CmdCanDeleteSupport As OracleCommand = Nothing
        Dim countAssoc As Long = 0
        ' Cleared at the start so the caller never sees an earlier value in objTitle when the
        ' support turns out to be deletable.
        objTitle = String.Empty

        Try
            'Recherche dans ContenuSommaire
            CmdCanDeleteSupport = OracleCommon.CreateOracleTextCommand("select IdContenuSommaire as idObj from sygid_contenusommaire where support = :IdSupport and rownum = 1 ", Me.DataSourceConnection)
            Me.Session.BindToTransaction(CmdCanDeleteSupport)
            OracleCommon.AddParamToCommand(CmdCanDeleteSupport, "IDSupport", OracleDbType.Int64, IdSupport)
            ' When nothing references the support, ExecuteScalar returns Nothing and CLng turns it
            ' into 0; otherwise the variable holds the referencing object's ID, not a count,
            ' despite its name.
            countAssoc = CLng(CmdCanDeleteSupport.ExecuteScalar)

            ' Any positive ID means the support is still in use. For example, if IdContenuSommaire
            ' 42 uses it, countAssoc is 42, the method returns False and objTitle is set from
            ' object 42.
            If countAssoc > 0 Then
                bCanDelete = False
                'Ajout du titre de l'objet
                objTitle = ObjetSysteme.GetObjet(countAssoc, Me.Session).Titre
            End If
        Catch ex As Exception
            ' A failure while looking up the title, as well as in the query, lands here and is
            ' reported as a CanDeleteSupport error.
            m_logger.Error("Erreur à l'exécution de la fonction 'CanDeleteSupport'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CanDeleteSupport") + ex.Message, ex)
        Finally
            If CmdCanDeleteSupport IsNot Nothing Then CmdCanDeleteSupport.Dispose()
        End Try
        Return bCanDelete
    End Function

#End Region

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Création d'un objet Support à l'aide d'un objectDatareader
    ''' </summary>
    ''' <param name="objReader">OracleDataReader: permettant de construire l'objet</param>
    ''' <returns>Support: l'objet du support</returns>
    ''' <remarks></remarks>
    ''' <history>
    '''     [27/07/2006]   Creation
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Function CreateSupportFromDataReader(ByRef objReader As OracleDataReader) As Support

        ' Columns are read by position, so every query passed in must select ID, CODE,
        ' DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TYPE in that order.
        ' FetchSupportReader's "SELECT *" result is not passed through here.
        Dim objSupport As New Support()

        With objReader
            ' ID is read without a null check because it is the key; each of the other columns is
            ' read only when not null, so a NULL column leaves the property at the default of a
            ' new Support.
            objSupport.Id = .GetInt64(0)
            ' String columns go through EncodeString before they are stored on the object; date
            ' columns are copied unchanged.
            If Not .IsDBNull(1) Then objSupport.Code = EncodeString(.GetString(1))
            If Not .IsDBNull(2) Then objSupport.Description = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then objSupport.CreerLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then objSupport.CreerPar = EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objSupport.ModifieLe = .GetDateTime(5)
            If Not .IsDBNull(6) Then objSupport.ModifiePar = EncodeString(.GetString(6))
            ' Oracle NUMBER columns come back as Decimal, so TYPE is read with GetDecimal,
            ' narrowed to Int32 and then cast to the TypeSupport enum. A stored 2 becomes the
            ' TypeSupport member whose value is 2.
            If Not .IsDBNull(7) Then objSupport.TypeSupport = CType(Convert.ToInt32(.GetDecimal(7)), TypeSupport)
        End With
        Return objSupport
    End Function

    ''' <summary>
    ''' Every command in this class runs on the session's shared connection rather than opening its
    ''' own; if that connection is not an OracleConnection, the cast throws InvalidCastException.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Me.Session.Connection, OracleConnection)
        End Get
    End Property

    '''<summary>
    ''' Charger tous les supports sous forme de reader
    ''' </summary>
    ''' <returns>le reader</returns>
    ''' <remarks>
    ''' </remarks>
    ''' Revision
    ''' Recopie de la classe en interne GED
    Public Function FetchSupportReader() As IDataReader Implements ISupportDAL.FetchSupportReader
        ' Unlike the other reads, no Try/Finally is used, so neither the command nor the reader is
        ' closed here.
        Dim CmdFetchSupport As OracleCommand = New OracleCommand

        With CmdFetchSupport
            .CommandType = CommandType.Text
            .Connection = Me.DataSourceConnection

            Me.Session.BindToTransaction(CmdFetchSupport)
            ' "SELECT *" returns the columns in the table's own order, which need not match the
            ' order used by CreateSupportFromDataReader.
            .CommandText = "SELECT * FROM SUPPORT"
        End With

        ' The reader is returned open on the session connection, so the caller must read it and
        ' close it; errors are not logged or wrapped in DALException.
        Return CmdFetchSupport.ExecuteReader()
    End Function
End Class

#End Region
