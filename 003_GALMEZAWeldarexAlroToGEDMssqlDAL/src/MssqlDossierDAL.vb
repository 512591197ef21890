' Provides SQL Server data access for folder records, which are rows of the Dossier table that
' hang off a row of the shared objet table. Read methods run a query, map each row into a Dossier
' through one of two mappers, and return one folder, a list, or matching ids. The full mapper
' reads only Dossier columns and then calls FetchObjet for the objet fields. The simple mapper
' fills everything from one joined row. Every command is created on the session's connection and
' passed to Session.BindToTransaction before it runs, so reads and writes join whatever
' transaction the session holds. Write methods start and commit a transaction only when the
' session has none, and errors are logged and rethrown as DALException.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports System.Data.SqlClient
Imports System.Text


Public Class MssqlDossierDAL : Inherits MssqlObjetDAL : Implements IDossierDAL

    ''' <summary>
    ''' The {0} slot receives the calling method's name, and each handler appends ex.Message after
    ''' the colon. For example, GetDossier yields "...execute the 'GetDossier' command on the Mssql
    ''' data source: " followed by the original message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' Only Dossier columns are selected, and objetID comes first because
    ''' CreateDossierObjectFromDataReader reads the id by ordinal 0. The objet fields are filled
    ''' afterwards by FetchObjet. Callers append their own WHERE clause to this text.
    ''' </summary>
    Private Const SQLFETCHDOSSIER As String = "SELECT objetID, verrouflag, verrouilleLe, verrouillePar, " & _
                "dateouverture, datefermeture, anneefinanciere, typedossier, iddossier, iddrive, isdriveitem , isonedrivefolder FROM Dossier"

    ''' <summary>
    ''' Used as is, with no clause appended: it returns only rows whose objet is marked SUPPRIME =
    ''' 'O' and whose iddossier is set. The trailing SUPPRIME column is selected, but the full
    ''' mapper does not read it.
    ''' </summary>
    Private Const SQLFETCHDOSSIERSUPPRIME As String = "SELECT objetID, verrouflag, verrouilleLe, verrouillePar, " & _
              "dateouverture, datefermeture, anneefinanciere, typedossier, iddossier, iddrive, isdriveitem , isonedrivefolder , SUPPRIME FROM Dossier inner join OBJET ON objet.id = dossier.objetid where SUPPRIME = 'O' and IDDOSSIER is not null"

    ''' <summary>
    ''' Keeps the same Dossier columns, but puts objet.id in position 0 so the ordinal-0 id read
    ''' still works. The join lets callers filter on objet columns such as idParent, type and
    ''' supprime.
    ''' </summary>
    Private Const SQLFETCHDOSSIERENFANT As String = "SELECT id, verrouflag, verrouilleLe, verrouillePar, " & _
                "dateouverture, datefermeture, anneefinanciere, typedossier, iddossier, iddrive, isdriveitem , isonedrivefolder FROM objet INNER JOIN Dossier ON objet.id = dossier.objetid"

    ''' <summary>
    ''' Selects every objet and Dossier column in one row for
    ''' CreateDossierObjectFromDataReaderSimple, which reads each column by name. Each name listed
    ''' here has to stay in step with that mapper's GetOrdinal calls.
    ''' </summary>
    Private Const SQLFETCHDOSSIERSIMPLE As String = "SELECT id, verrouflag, verrouilleLe, verrouillePar, " & _
                       "dateouverture, datefermeture, anneefinanciere, typedossier, idparent, modifiele, creele, " & _
                       "titre, description, creepar, modifiepar, type, objetsecuresid, idConvention, Icone, Supprime, iduniteadministrative, idconfidentiality, iddossier, iddrive, isdriveitem , isonedrivefolder " & _
                        "FROM objet INNER JOIN Dossier ON objet.id = dossier.objetid"

    ''' <summary>
    ''' The column order id, type, titre, modifieLe, modifiePar is relied on by
    ''' CreateObjetEnfantFromDataReader, which reads positions 0 to 4. Reordering these columns
    ''' would put values into the wrong properties.
    ''' </summary>
    Private Const SQLFETCHENFANTDOSSIER As String = "SELECT id, type, titre, modifieLe, modifiePar " & _
                                        "FROM objet"

    ''' <summary>
    ''' Pairs an object id with the CODE of each classification linked to it through CALENDRIER. An
    ''' object with several CALENDRIER rows yields one row per link.
    ''' </summary>
    Private Const SQLFETCHDOSSIERCLASSIFICATION As String = "SELECT objet.ID, CODECLASSIFICATION.CODE FROM objet INNER JOIN CALENDRIER ON objet.id = CALENDRIER.idOBJET " & _
                                                            "INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID"

    ''' <summary>
    ''' One logger is shared by all instances, and every catch block below writes to it before
    ''' rethrowing.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger

    ''' <summary>
    ''' Loads one folder by its objet id using the full mapper. A missing row raises
    ''' RecordInexistantException, which reaches the caller unwrapped, so callers can tell "not
    ''' found" apart from a database failure, which arrives as DALException.
    ''' </summary>
    Function GetDossier(ByVal dossierID As Long) As Dossier Implements IDossierDAL.GetDossier

        Dim dataReader As SqlDataReader = Nothing
        ' The command is created on the session's connection and then bound to the session's
        ' transaction. Without the binding it would run outside a transaction the caller may have
        ' opened.
        Dim cmd As SqlCommand = CreateMssqlTextCommand(SQLFETCHDOSSIER + _
                                    " WHERE Objetid = @IdObjet", Me.DataSourceConnection)
        MyBase.Session.BindToTransaction(cmd)

        ' The id travels as a BigInt parameter instead of being concatenated into the SQL text.
        AddParamToCommand(cmd, "IdObjet", SqlDbType.BigInt, dossierID)

        Try

            ' SingleRow makes the reader return at most one row. If several Dossier rows shared an
            ' objetid, only the first the server returns would be mapped.
            dataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dataReader.Read Then
                Return CreateDossierObjectFromDataReader(dataReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au dossier ID #" & dossierID)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossier") + ex.Message, ex)
        Finally
            ' Finally also runs after the Return above, so the folder is fully mapped, including
            ' the FetchObjet call, before the command is disposed and the reader closed.
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
        End Try

    End Function

    ''' <summary>
    ''' Same flow as GetDossier, but the match is on the string column iddossier, bound as VarChar.
    ''' With no ORDER BY and SingleRow, duplicate iddossier values return whichever row the server
    ''' yields first.
    ''' </summary>
    Function GetDossier365(ByVal microsoft365ID As String) As Dossier Implements IDossierDAL.GetDossier365

        Dim dataReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = CreateMssqlTextCommand(SQLFETCHDOSSIER + _
                                    " WHERE iddossier = @microsoft365ID", Me.DataSourceConnection)
        MyBase.Session.BindToTransaction(cmd)

        AddParamToCommand(cmd, "microsoft365ID", SqlDbType.VarChar, microsoft365ID)

        Try

            dataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dataReader.Read Then
                Return CreateDossierObjectFromDataReader(dataReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au dossier 365 ID #" & microsoft365ID)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossier365'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossier365") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns every logically deleted folder that still carries an iddossier value. When nothing
    ''' matches, the list comes back empty rather than raising an exception. The
    ''' RecordInexistantException catch matters only if the mapper or FetchObjet raises it while
    ''' reading.
    ''' </summary>
    Function GetDossier365Supprimes() As List(Of Dossier) Implements IDossierDAL.GetDossier365Supprimes

        Dim retList As New List(Of Dossier)

        Dim dataReader As SqlDataReader = Nothing
        Dim cmd As SqlCommand = CreateMssqlTextCommand(SQLFETCHDOSSIERSUPPRIME, Me.DataSourceConnection)
        MyBase.Session.BindToTransaction(cmd)

        Try

            ' Each row is mapped with the full mapper while the reader stays open, so FetchObjet
            ' runs once per row.
            dataReader = cmd.ExecuteReader()
            While dataReader.Read()
                retList.Add(CreateDossierObjectFromDataReader(dataReader))
            End While
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossier365Supprimes'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossier365Supprimes") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
        End Try
        Return retList
    End Function

    ''' <summary>
    ''' Same lookup and error handling as GetDossier, but it uses the joined query and the simple
    ''' mapper. The objet fields come from the same row, with no FetchObjet call, and a folder of
    ''' type Vert also gets its Type adjusted.
    ''' </summary>
    Function GetDossierSimple(ByVal dossierID As Long) As Dossier Implements IDossierDAL.GetDossierSimple
        Dim cmd As SqlCommand = Nothing
        Dim dataReader As SqlDataReader = Nothing

        cmd = New SqlCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection

        MyBase.Session.BindToTransaction(cmd)

        ' The WHERE clause filters on Dossier.objetid, and the inner join guarantees it equals the
        ' objet.id column that the simple mapper reads.
        cmd.CommandText = SQLFETCHDOSSIERSIMPLE + _
            " WHERE Objetid = @IdObjet"

        AddParamToCommand(cmd, "IdObjet", SqlDbType.BigInt, dossierID)

        Try

            dataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dataReader.Read Then
                Return CreateDossierObjectFromDataReaderSimple(dataReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au dossier ID #" & dossierID)
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierSimple'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierSimple") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists lightweight entries for the direct children of idParent of any object type except 1,
    ''' 4, 9 and 10, skipping deleted ones. When there are no children the list is empty. All
    ''' failures, including any not-found exception, are wrapped in DALException here.
    ''' </summary>
    Function GetObjetEnfantList(ByVal idParent As Long) As ObjetEnfantDossierlist Implements IDossierDAL.GetObjetEnfantList
        Dim objetEnfantList As New ObjetEnfantDossierlist
        Dim cmd As New SqlCommand
        Dim dataReader As SqlDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection

        Me.Session.BindToTransaction(cmd)

        ' In SQL, SUPPRIME <> 'O' is not true when SUPPRIME is NULL, so rows with a NULL flag are
        ' filtered out along with deleted ones.
        cmd.CommandText = SQLFETCHENFANTDOSSIER + _
                            " WHERE objet.idParent = @IdParent AND SUPPRIME <> 'O' AND objet.type not in (1, 4, 9, 10)"

        AddParamToCommand(cmd, "IdParent", SqlDbType.BigInt, idParent)

        Try

            dataReader = cmd.ExecuteReader

            While dataReader.Read
                ' Only the five columns of SQLFETCHENFANTDOSSIER are read per row, with no further
                ' lookups, which keeps this listing cheap compared with the Dossier lists.
                objetEnfantList.Add(CreateObjetEnfantFromDataReader(dataReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetObjetEnfantList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjetEnfantList") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
        End Try

        Return objetEnfantList
    End Function

    ''' <summary>
    ''' Returns the non-deleted child folders of type 3 or 13 under idParent. Each row is mapped
    ''' with the full mapper, so FetchObjet runs once per child while the reader is open.
    ''' </summary>
    Function GetDossierEnfantList(ByVal idParent As Long) As DossierList Implements IDossierDAL.GetDossierEnfantList

        Dim dossierList As New DossierList
        Dim cmd As SqlCommand = Nothing
        Dim dataReader As SqlDataReader = Nothing

        ' The filter uses objet columns (idParent, type, supprime), which is why this query starts
        ' from objet and joins Dossier.
        cmd = CreateMssqlTextCommand(SQLFETCHDOSSIERENFANT + _
                " WHERE objet.idParent = @IdParent AND (objet.type = 3 or objet.type = 13) AND objet.supprime <> 'O'", DataSourceConnection)
        MyBase.Session.BindToTransaction(cmd)

        AddParamToCommand(cmd, "IdParent", SqlDbType.BigInt, idParent)

        Try
            dataReader = cmd.ExecuteReader
            While dataReader.Read

                dossierList.Add(CreateDossierObjectFromDataReader(dataReader))

            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierEnfantList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierEnfantList") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
        End Try

        ' The query has no ORDER BY, so this call after the reader is closed is what orders the
        ' result, using the titre key and the argument 0 passed to DossierList.SortList.
        dossierList.SortList("titre", 0)

        Return dossierList

    End Function

    ''' <summary>
    ''' Returns the non-deleted folders of type 3 or 13 belonging to one convention, mapped with the
    ''' full mapper. The order is whatever the server returns, and the list is empty when none
    ''' match.
    ''' </summary>
    Function GetDossierListByConvention(ByVal idConvention As Long) As DossierList Implements IDossierDAL.GetDossierListByConvention

        Dim retList As New DossierList
        Dim cmd As New SqlCommand
        Dim dataReader As SqlDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection

        MyBase.Session.BindToTransaction(cmd)

        ' The column list repeats SQLFETCHDOSSIERENFANT inline with objet.id first, because the
        ' full mapper reads the id by ordinal 0. A column change made to the constant has to be
        ' copied here by hand.
        cmd.CommandText = "SELECT id, verrouflag, verrouilleLe, verrouillePar, " & _
                           "dateouverture, datefermeture, anneefinanciere, typedossier, iddossier, iddrive, isdriveitem , isonedrivefolder FROM objet INNER JOIN Dossier ON objet.id = dossier.objetid WHERE objet.idconvention = @IdConvention" & _
                           " AND (objet.type = 3 OR objet.type = 13) AND objet.supprime <> 'O' "


        AddParamToCommand(cmd, "IdConvention", SqlDbType.BigInt, idConvention)

        Try

            dataReader = cmd.ExecuteReader

            While dataReader.Read

                retList.Add(CreateDossierObjectFromDataReader(dataReader))

            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierListByConvention'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierListByConvention") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
        End Try
        Return retList
    End Function

    ''' <summary>
    ''' Same filter as GetDossierListByConvention, but it selects the full joined column list and
    ''' uses the simple mapper. Each folder is therefore built from its row alone, without a
    ''' FetchObjet call per folder.
    ''' </summary>
    Function GetDossierListByConventionSimple(ByVal idConvention As Long) As DossierList Implements IDossierDAL.GetDossierListByConventionSimple
        Dim retList As New DossierList
        Dim cmd As New SqlCommand
        Dim dataReader As SqlDataReader = Nothing

        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection

        MyBase.Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT id, verrouflag, verrouilleLe, verrouillePar, " & _
                           "dateouverture, datefermeture, anneefinanciere, typedossier, idparent, modifiele, creele, " & _
                           "titre, description, creepar, modifiepar, type, objetsecuresid, idConvention, Icone, Supprime, iduniteadministrative, idconfidentiality, iddossier, iddrive, isdriveitem , isonedrivefolder " & _
                           "FROM objet INNER JOIN Dossier ON objet.id = dossier.objetid WHERE objet.idconvention = @IdConvention" & _
                           " AND (objet.type = 3 OR objet.type = 13) AND objet.supprime <> 'O' "


        AddParamToCommand(cmd, "IdConvention", SqlDbType.BigInt, idConvention)

        Try

            dataReader = cmd.ExecuteReader

            While dataReader.Read

                ' The simple mapper also sets Type to DossierGID for folders whose TypeDossier is
                ' Vert, which the full-mapper variant above does not do.
                retList.Add(CreateDossierObjectFromDataReaderSimple(dataReader))

            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierListByConventionSimple'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierListByConventionSimple") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
        End Try
        Return retList
    End Function

    ''' <summary>
    ''' Cette fonction insère un nouveau dossier.
    ''' </summary>
    ''' <param name="newDossier">Le nouveau dossier à insérer</param>
    Function InsertDossier(ByVal newDossier As Dossier) As Dossier Implements IDossierDAL.InsertDossier

        Dim cmd As SqlCommand = Nothing
        Dim commitNow As Boolean

        ' When the session has no transaction, this method opens one and sets commitNow, so it
        ' commits or rolls back only what it started. Inside a caller's transaction it leaves both
        ' decisions to the caller and only rethrows.
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            commitNow = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            With newDossier

                ' The shared objet row is written first, and the INSERT below reads .ID afterwards
                ' as the objetid. Both writes run on the same session, so a failure in the second
                ' one is undone together with the first when this method owns the transaction.
                SaveObjet(newDossier)

                cmd = New SqlCommand
                cmd.CommandType = CommandType.Text
                cmd.Connection = Me.DataSourceConnection

                MyBase.Session.BindToTransaction(cmd)

                cmd.CommandText = "INSERT INTO Dossier (objetid, verrouflag, verrouilleLe, verrouillePar, " & _
                                "dateOuverture, dateFermeture, anneeFinanciere, typeDossier, iddossier , iddrive, isdriveitem , isonedrivefolder) " & _
                                "VALUES (@IDObject, @verrouFlag, @verrouilleLe, @verrouillePar, @dateOuverture, @dateFermeture, " & _
                                "@anneeFinanciere, @typeDossier, @iddossier, @iddrive, @isdriveitem , @isonedrivefolder)"

                ' Ajouter le paramètre IDObjet
                AddParamToCommand(cmd, "IDObject", SqlDbType.BigInt, .ID)

                ' The lock state is stored as the character "1" or "0". Both mappers treat only
                ' "1" as locked and then call Verrouiller.
                If .EstVerrouille Then
                    AddParamToCommand(cmd, "verrouFlag", SqlDbType.Char, "1")
                Else
                    AddParamToCommand(cmd, "verrouFlag", SqlDbType.Char, "0")
                End If

                ' A Date equal to Nothing is the default DateTime value, which this code uses to
                ' mean "no date" and stores as NULL. The mappers leave the property at that
                ' default when the column is NULL, so the value round-trips.
                If .VerrouilleLe = Nothing Then
                    AddParamToCommand(cmd, "verrouilleLe", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "verrouilleLe", SqlDbType.DateTime, .VerrouilleLe)
                End If

                AddParamToCommand(cmd, "verrouillePar", SqlDbType.VarChar, .VerrouillePar)

                If .DateOuverture = Nothing Then
                    AddParamToCommand(cmd, "dateOuverture", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "dateOuverture", SqlDbType.DateTime, .DateOuverture)
                End If

                If .Datefermeture = Nothing Then
                    AddParamToCommand(cmd, "dateFermeture", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "dateFermeture", SqlDbType.DateTime, .Datefermeture)
                End If


                AddParamToCommand(cmd, "anneeFinanciere", SqlDbType.VarChar, .AnneeFinanciere)
                ' TypeDossier is sent as Decimal to match the column, which the mappers read back
                ' with GetDecimal and convert with CInt.
                AddParamToCommand(cmd, "TypeDossier", SqlDbType.Decimal, .TypeDossier)
                AddParamToCommand(cmd, "iddossier", SqlDbType.VarChar, .IdDossier)
                AddParamToCommand(cmd, "iddrive", SqlDbType.VarChar, .IdDrive)
                ' Booleans are written through GetCharFromBoolean and read back through
                ' SetBooleanFromChar. Both helpers must agree on the characters used, or a saved
                ' flag would come back different.
                AddParamToCommand(cmd, "isdriveitem", SqlDbType.VarChar, GetCharFromBoolean(.IsDriveItem))
                AddParamToCommand(cmd, "isonedrivefolder", SqlDbType.VarChar, GetCharFromBoolean(.IsOneDriveFolder))

            End With

            ' The command is created inside the With block, so it runs only after SaveObjet has
            ' succeeded and every parameter has been added.
            cmd.ExecuteNonQuery()

            If commitNow Then MyBase.Session.CommitTransaction()

        Catch ex As Exception
            ' Rolling back here undoes both the objet row and the Dossier row, but only when this
            ' method opened the transaction. Otherwise the caller still holds a transaction that
            ' contains the partial write.
            If commitNow Then MyBase.Session.RollbackTransaction()

            m_logger.Error("Erreur à l'exécution de la fonction 'InsertDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertDossier") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

        ' The same instance that was passed in is returned, after SaveObjet has been called on it.
        Return newDossier

    End Function

    ''' <summary>
    ''' Cette procédure met à jour un enregistrement du dossier.
    ''' </summary>
    ''' <param name="objDossier">Le dossier à mettre à jour</param>
    Sub UpdateDossier(ByVal objDossier As Dossier) Implements IDossierDAL.UpdateDossier
        Dim commitNow As Boolean
        Dim cmd As SqlCommand = Nothing

        ' Uses the same transaction ownership rule as InsertDossier: commit or roll back only when
        ' this method opened the transaction.
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            commitNow = True
            MyBase.Session.BeginTransaction()
        End If

        Try
            With objDossier

                ' The objet row is updated first, on the same session, so both updates commit or
                ' roll back together when this method owns the transaction.
                UpdateObjet(objDossier, True, True)

                cmd = New SqlCommand
                cmd.CommandType = CommandType.Text
                cmd.Connection = Me.DataSourceConnection


                MyBase.Session.BindToTransaction(cmd)

                ' If no Dossier row has this objetid, the UPDATE affects zero rows without an
                ' error. The row count is not checked, so the objet update still commits.
                cmd.CommandText = "UPDATE Dossier SET verrouflag = @verrouFlag, verrouilleLe = @verrouilleLe, " & _
                                    "verrouillePar = @verrouillePar, dateOuverture = @dateOuverture, dateFermeture = @dateFermeture, " & _
                                    "anneeFinanciere = @anneeFinanciere, typeDossier = @typeDossier, iddossier = @iddossier, iddrive = @iddrive, isdriveitem = @isdriveitem , isonedrivefolder = @isonedrivefolder " & _
                                    "WHERE objetid = @IDObject"

                If .EstVerrouille Then
                    AddParamToCommand(cmd, "verrouFlag", SqlDbType.Char, "1")
                Else
                    AddParamToCommand(cmd, "verrouFlag", SqlDbType.Char, "0")
                End If

                If .VerrouilleLe = Nothing Then
                    AddParamToCommand(cmd, "verrouilleLe", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "verrouilleLe", SqlDbType.DateTime, .VerrouilleLe)
                End If

                AddParamToCommand(cmd, "verrouillePar", SqlDbType.VarChar, .VerrouillePar)

                If .DateOuverture = Nothing Then
                    AddParamToCommand(cmd, "dateOuverture", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "dateOuverture", SqlDbType.DateTime, .DateOuverture)
                End If

                If .Datefermeture = Nothing Then
                    AddParamToCommand(cmd, "dateFermeture", SqlDbType.DateTime, DBNull.Value)
                Else
                    AddParamToCommand(cmd, "dateFermeture", SqlDbType.DateTime, .Datefermeture)
                End If

                AddParamToCommand(cmd, "anneeFinanciere", SqlDbType.VarChar, .AnneeFinanciere)
                AddParamToCommand(cmd, "TypeDossier", SqlDbType.Decimal, .TypeDossier)
                AddParamToCommand(cmd, "iddossier", SqlDbType.VarChar, .IdDossier)
                AddParamToCommand(cmd, "iddrive", SqlDbType.VarChar, .IdDrive)
                AddParamToCommand(cmd, "isdriveitem", SqlDbType.VarChar, GetCharFromBoolean(.IsDriveItem))
                AddParamToCommand(cmd, "isonedrivefolder", SqlDbType.VarChar, GetCharFromBoolean(.IsOneDriveFolder))

                ' SqlClient matches parameters by name, so adding IDObject last, after the SET
                ' values, does not affect which value each placeholder receives.
                AddParamToCommand(cmd, "IDObject", SqlDbType.BigInt, .ID)

            End With

            cmd.ExecuteNonQuery()

            If commitNow Then MyBase.Session.CommitTransaction()

        Catch ex As Exception
            If commitNow Then MyBase.Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDossier") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Cette procédure supprime logiquement un enregistrement du dossier.
    ''' </summary>
    ''' <param name="obj">Le dossier à supprimer</param>
    Sub DeleteDossier(ByVal obj As GEDObjet) Implements IDossierDAL.DeleteDossier

        ' A logical delete only changes the objet row, so this method defers entirely to
        ' DeleteObjet and does no transaction handling of its own.
        Try
            'IDObjet, Supprime
            DeleteObjet(obj)

        Catch ex As DALException
            ' A DALException from DeleteObjet is rethrown as is so that it is not wrapped and
            ' logged a second time. Any other exception is wrapped below.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDossier") + ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Cette procédure supprime réellement un enregistrement du dossier.
    ''' Les dossiers sont des objets. La suppression d'un dossier entraîne donc la suppression dans
    ''' les tables parentes et enfants. Dans cette méthode, nous supprimons la référence de l'objet
    ''' puis l'objet lui-même, et nous journalisons l'événement.
    ''' </summary>
    Sub DeleteDossierPermanently(ByVal obj As GEDObjet) Implements IDossierDAL.DeleteDossierPermanently
        Dim commitNow As Boolean

        ' Opens a transaction when none exists, so the reference removal, the object removal and
        ' the event log all commit or roll back together.
        If MyBase.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            commitNow = True
            MyBase.Session.BeginTransaction()
        End If

        Try

            ' Fetches the references in which this object is the first party. Only the first entry
            ' of that list is deleted below.
            Dim objetRefList As ObjetRefList = ObjetRefList.GetObjetRefObjet1(MyBase.Session, obj.ID)

            If Not objetRefList Is Nothing And objetRefList.Count > 0 Then
                Dim objetRef As ObjetRef = objetRefList.Item(0)
                If Not objetRef Is Nothing Then objetRef.Delete(MyBase.Session)
            End If

            ' Runs after the reference is removed. It is followed by the event log, which passes
            ' the same session and uses the title still held by obj.
            DeleteObjetPermanently(obj)

            ' The log entry is written before the commit, so it is part of the same unit of work
            ' when this method opened the transaction.
            GestionnaireEvenements.LoguerEvenement(TypeEvenement.Supprimer, obj.ID, GEDEntiteTypes.Dossier, obj.Titre, MyBase.Session)

            'Si on a ouvert ici la transaction, la fermer..
            If commitNow Then
                MyBase.Session.CommitTransaction()
            End If

        Catch ex As Exception

            If commitNow Then
                MyBase.Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDossierPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDossierPermanently") + ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cette procédure restaure le statut Supprimé d'un dossier.
    ''' Les dossiers sont des objets. La restauration d'un dossier entraîne donc la restauration dans
    ''' OBJET.
    ''' </summary>
    Sub RestoreDossier(ByVal obj As GEDObjet) Implements IDossierDAL.RestoreDossier

        ' Restoring only affects the objet row. Any exception from RestoreObjet, including a
        ' DALException, is logged and wrapped in a new DALException.
        Try
            'IDObjet, Supprime
            RestoreObjet(obj)

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreDossier") + ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the smallest id among non-deleted objects of the convention that match one search
    ''' criterion, or 0 when nothing matches, because result is never assigned in that case. Join
    ''' clauses are appended to CommandText as each case requires, while the WHERE text is collected
    ''' separately and appended last so it follows every join.
    ''' </summary>
    Function GetFolderIdToSearch(idConvention As Long, searchType As String, valueToSearch As String, metaName As String, fromFolderId As Long, typesList() As Integer) As Long Implements IDossierDAL.GetFolderIdToSearch
        Dim result As Long
        Dim cmd As SqlCommand = Nothing
        Dim dataReader As SqlDataReader = Nothing

        Dim customWhereStatement As String = " where objet.idconvention = @idconv and objet.supprime <> 'O'"

        ' Type filters are written into the SQL as numbers joined by OR. For example, {3, 13} adds
        ' " AND (objet.type = 3 OR objet.type = 13)". An empty array adds no type filter at all.
        If typesList.Count > 0 Then
            Dim sb As New StringBuilder
            For Each folderType As Long In typesList
                If sb.Length > 0 Then
                    sb.Append(" OR ")
                End If
                sb.Append("objet.type = " + folderType.ToString)
            Next

            customWhereStatement += " AND (" + sb.ToString + ")"

        End If

        cmd = New SqlCommand
        cmd.CommandType = CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        ' The timeout comes from the shared Parametres setting for selects, rather than the
        ' provider default.
        cmd.CommandTimeout = Parametres.CommandTimeOutSelect
        MyBase.Session.BindToTransaction(cmd)

        cmd.CommandText = "SELECT TOP 1 objet.id FROM objet"

        Try
            AddParamToCommand(cmd, "idconv", SqlDbType.BigInt, idConvention)

            ' searchType is matched case-insensitively through ToUpper. An unrecognised value adds
            ' no criterion, leaving only the convention, type and parent filters.
            Select Case searchType.ToUpper
                Case "TITLE"
                    ' Compares against the stored uppercase title with the value uppercased too.
                    ' COLLATE French_CI_AI also makes the comparison ignore case and accents.
                    customWhereStatement += " AND objet.TITREUPPER = @title " & _
                                        " COLLATE French_CI_AI"
                    AddParamToCommand(cmd, "title", SqlDbType.VarChar, valueToSearch.ToUpper)

                Case "METADATA"
                    ' Joins the metadata instances owned by the object. Both the metadata title
                    ' and its value must match, and the COLLATE clause applies to the value
                    ' comparison only.
                    cmd.CommandText += " inner join GED_INSTANCEMETADONNEE ON objet.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE "
                    customWhereStatement += " AND GED_INSTANCEMETADONNEE.TITREUPPER = @metaTitle and GED_INSTANCEMETADONNEE.VALEURUPPER = @metavalue " & _
                                            " COLLATE French_CI_AI"
                    AddParamToCommand(cmd, "metaTitle", SqlDbType.VarChar, metaName.ToUpper)
                    AddParamToCommand(cmd, "metavalue", SqlDbType.VarChar, valueToSearch.ToUpper)

                Case "OBJECTID"
                    customWhereStatement += " AND objet.ID = @id"
                    ' CLng throws when valueToSearch is not numeric, and that exception ends up
                    ' wrapped in DALException by the catch below.
                    AddParamToCommand(cmd, "id", SqlDbType.BigInt, CLng(valueToSearch))

                Case "CLASSIFICATION"
                    cmd.CommandText += " INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET INNER JOIN" & _
                                      " CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID "
                    ' Both sides are trimmed and uppercased before comparing. For example, " ab1 "
                    ' is sent as "AB1" and matches a stored code of "ab1 ".
                    customWhereStatement += " AND RTRIM(LTRIM(UPPER(CODECLASSIFICATION.CODE))) = @codeClass COLLATE French_CI_AI"
                    AddParamToCommand(cmd, "codeClass", SqlDbType.VarChar, valueToSearch.ToUpper.Trim)

            End Select

            ' A positive fromFolderId limits the search to direct children of that folder. A value
            ' of 0 or less searches the whole convention.
            If fromFolderId > 0 Then
                customWhereStatement += " AND objet.IDPARENT = @idParent"
                AddParamToCommand(cmd, "idParent", SqlDbType.BigInt, fromFolderId)
            End If

            ' TOP 1 together with ORDER BY ID ASC picks the lowest matching id. If objects 42 and
            ' 17 both match, the method returns 17.
            cmd.CommandText += customWhereStatement + " ORDER BY ID ASC"

            dataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dataReader.Read() Then
                ' GetInt64 expects objet.id to be a bigint column.
                result = dataReader.GetInt64(dataReader.GetOrdinal("id"))
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetFolderIdToSearch'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFolderIdToSearch") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then dataReader.Close()
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns, in id order, the ids of non-deleted objects of type 3, 13 or 15 in the convention
    ''' whose titre or description contains searchCriteria, ignoring case and accents.
    ''' </summary>
    Function GetIdDossiersList(idConvention As Long, searchCriteria As String) As IList(Of Long) Implements IDossierDAL.GetIdDossiersList
        Dim retList As List(Of Long) = New List(Of Long)
        Dim cmd As SqlCommand = Nothing
        Dim dataReader As SqlDataReader = Nothing

        Try
            cmd = New SqlCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = Me.DataSourceConnection

            MyBase.Session.BindToTransaction(cmd)

            cmd.CommandText = "SELECT id FROM objet WHERE objet.idconvention = @IdConvention" & _
                               " AND (objet.type = 3 OR objet.type = 13 OR objet.type = 15) AND objet.supprime <> 'O'" & _
                               " AND (objet.titre LIKE @searchCriteria " & _
                               "COLLATE French_CI_AI OR objet.Description LIKE @searchCriteria COLLATE French_CI_AI)"

            AddParamToCommand(cmd, "idConvention", SqlDbType.BigInt, idConvention)
            ' The criterion is wrapped in %, so "plan" becomes "%plan%" and one parameter serves
            ' both LIKE tests. Any %, _ or [ inside searchCriteria keeps its LIKE meaning. An
            ' empty criterion matches every object with a non-null titre or description.
            AddParamToCommand(cmd, "searchCriteria", SqlDbType.VarChar, "%" + searchCriteria + "%")

            cmd.CommandText += " ORDER BY ID"

            dataReader = cmd.ExecuteReader
            Dim folderId As Long

            While dataReader.Read

                folderId = dataReader.GetInt64(dataReader.GetOrdinal("id"))

                retList.Add(folderId)

            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIdDossiersList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetIdDossiersList") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
        End Try

        Return retList
    End Function

    ''' <summary>
    ''' Reads the id by position 0, so every query feeding this mapper must select the id first. All
    ''' other columns are read by name. verrouflag is read without a NULL check, so the column must
    ''' hold a value.
    ''' </summary>
    Private Function CreateDossierObjectFromDataReader(ByRef objReader As SqlDataReader) As Dossier

        Dim objDossier As New Dossier

        With objReader

            objDossier.ID = .GetInt64(0)

            If EncodeString(.GetString(.GetOrdinal("verrouflag"))) = "1" Then objDossier.Verrouiller()

            If Not .IsDBNull(.GetOrdinal("verrouilleLe")) Then objDossier.VerrouilleLe = .GetDateTime(.GetOrdinal("verrouilleLe"))

            If Not .IsDBNull(.GetOrdinal("verrouillePar")) Then objDossier.VerrouillePar = EncodeString(.GetString(.GetOrdinal("verrouillePar")))

            If Not .IsDBNull(.GetOrdinal("dateouverture")) Then objDossier.DateOuverture = .GetDateTime(.GetOrdinal("dateouverture"))

            If Not .IsDBNull(.GetOrdinal("datefermeture")) Then objDossier.Datefermeture = .GetDateTime(.GetOrdinal("datefermeture"))

            If Not .IsDBNull(.GetOrdinal("anneefinanciere")) Then objDossier.AnneeFinanciere = EncodeString(.GetString(.GetOrdinal("anneefinanciere")))
            ' typedossier is stored as a decimal and converted to Integer with CInt.
            If Not .IsDBNull(.GetOrdinal("typedossier")) Then objDossier.TypeDossier = CInt(.GetDecimal(.GetOrdinal("typedossier")))

            If Not .IsDBNull(.GetOrdinal("iddossier")) Then objDossier.IdDossier = EncodeString(.GetString(.GetOrdinal("iddossier")))

            If Not .IsDBNull(.GetOrdinal("iddrive")) Then objDossier.IdDrive = EncodeString(.GetString(.GetOrdinal("iddrive")))
            If Not .IsDBNull(.GetOrdinal("isdriveitem")) Then objDossier.IsDriveItem = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("isdriveitem"))))
            If Not .IsDBNull(.GetOrdinal("isonedrivefolder")) Then objDossier.IsOneDriveFolder = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("isonedrivefolder"))))

        End With

        ' Called while the caller's reader is still open on the current row. It fills the objet
        ' fields that this mapper's query does not select.
        FetchObjet(objDossier)

        Return objDossier

    End Function

    ''' <summary>
    ''' Reads everything by name from the joined row and makes no further calls. modifiele, creele,
    ''' idConvention and verrouflag are read without NULL checks, so those columns must hold values.
    ''' </summary>
    Private Function CreateDossierObjectFromDataReaderSimple(ByRef objReader As SqlDataReader) As Dossier

        Dim objDossier As New Dossier

        With objReader

            objDossier.ID = .GetInt64(.GetOrdinal("id"))

            If EncodeString(.GetString(.GetOrdinal("verrouflag"))) = "1" Then objDossier.Verrouiller()

            If Not .IsDBNull(.GetOrdinal("verrouilleLe")) Then objDossier.VerrouilleLe = .GetDateTime(.GetOrdinal("verrouilleLe"))

            If Not .IsDBNull(.GetOrdinal("verrouillePar")) Then objDossier.VerrouillePar = EncodeString(.GetString(.GetOrdinal("verrouillePar")))

            If Not .IsDBNull(.GetOrdinal("dateouverture")) Then objDossier.DateOuverture = .GetDateTime(.GetOrdinal("dateouverture"))

            If Not .IsDBNull(.GetOrdinal("datefermeture")) Then objDossier.Datefermeture = .GetDateTime(.GetOrdinal("datefermeture"))

            If Not .IsDBNull(.GetOrdinal("anneefinanciere")) Then objDossier.AnneeFinanciere = EncodeString(.GetString(.GetOrdinal("anneefinanciere")))
            If Not .IsDBNull(.GetOrdinal("typedossier")) Then
                objDossier.TypeDossier = CInt(.GetDecimal(.GetOrdinal("typedossier")))
                ' A folder whose TypeDossier is Vert gets its Type set to DossierGID, the kind
                ' that Dossier gives Vert. The full reader does not do this.
                If objDossier.TypeDossier = DossierVirtuelTypes.bl.Vert Then
                    objDossier.Type = GEDObjetTypes.DossierGID
                End If
            End If
            If Not .IsDBNull(.GetOrdinal("iddossier")) Then objDossier.IdDossier = EncodeString(.GetString(.GetOrdinal("iddossier")))
            If Not .IsDBNull(.GetOrdinal("iddrive")) Then objDossier.IdDrive = EncodeString(.GetString(.GetOrdinal("iddrive")))
            If Not .IsDBNull(.GetOrdinal("isdriveitem")) Then objDossier.IsDriveItem = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("isdriveitem"))))
            If Not .IsDBNull(.GetOrdinal("isonedrivefolder")) Then objDossier.IsOneDriveFolder = SetBooleanFromChar(EncodeString(.GetString(.GetOrdinal("isonedrivefolder"))))

            ' A NULL idparent leaves IDParent at its default value.
            If Not .IsDBNull(.GetOrdinal("idparent")) Then objDossier.IDParent = .GetInt64(.GetOrdinal("idparent"))

            objDossier.ModifieLe = .GetDateTime(.GetOrdinal("modifiele"))
            objDossier.CreerLe = .GetDateTime(.GetOrdinal("creele"))

            If Not .IsDBNull(.GetOrdinal("titre")) Then objDossier.Titre = EncodeString(.GetString(.GetOrdinal("titre")))
            If Not .IsDBNull(.GetOrdinal("description")) Then objDossier.description = EncodeString(.GetString(.GetOrdinal("description")))
            If Not .IsDBNull(.GetOrdinal("creepar")) Then objDossier.CreerPar = EncodeString(.GetString(.GetOrdinal("creepar")))
            If Not .IsDBNull(.GetOrdinal("modifiepar")) Then objDossier.ModifiePar = EncodeString(.GetString(.GetOrdinal("modifiepar")))
            If Not .IsDBNull(.GetOrdinal("objetsecuresid")) Then objDossier.ObjetSecureSID = EncodeString(.GetString(.GetOrdinal("objetsecuresid")))
            objDossier.IdConvention = .GetInt64(.GetOrdinal("idConvention"))
            If Not .IsDBNull(.GetOrdinal("Icone")) Then objDossier.NumeroIcone = EncodeString(.GetString(.GetOrdinal("Icone")))
            ' Supprime is copied as the stored character, the same flag the queries compare
            ' against 'O'.
            If Not .IsDBNull(.GetOrdinal("Supprime")) Then objDossier.Supprime = EncodeString(.GetString(.GetOrdinal("Supprime")))


            If Not .IsDBNull(.GetOrdinal("iduniteadministrative")) Then objDossier.IdUniteAdministrative = .GetInt64(.GetOrdinal("iduniteadministrative"))
            If Not .IsDBNull(.GetOrdinal("idconfidentiality")) Then objDossier.IdConfidentiality = .GetInt64(.GetOrdinal("idconfidentiality"))


        End With

        Return objDossier

    End Function

    ''' <summary>
    ''' Builds a child entry from positions 0 to 4 of SQLFETCHENFANTDOSSIER. The type column is read
    ''' as a decimal and cast straight to GEDObjetTypes.
    ''' </summary>
    Private Function CreateObjetEnfantFromDataReader(ByRef objReader As SqlDataReader) As ObjetEnfantDossier

        Dim obj As New ObjetEnfantDossier

        With objReader
            obj.ID = .GetInt64(0)

            If Not .IsDBNull(1) Then obj.Type = CType(.GetDecimal(1), GEDObjetTypes)
            If Not .IsDBNull(2) Then obj.Titre = EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then obj.ModifieLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then obj.ModifiePar = EncodeString(.GetString(4))

        End With

        Return obj

    End Function

#Region " Accesseurs "

    ''' <summary>
    ''' The session's connection is cast to SqlConnection. DirectCast throws InvalidCastException if
    ''' the session holds a connection of another type.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return DirectCast(MyBase.Session.Connection, SqlConnection)
        End Get
    End Property

#End Region

#Region " Constructeurs "

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

    ''' <summary>
    ''' Returns every matching non-deleted object of type 3, 13 or 15, loading each one through
    ''' Dossier.GetDossier on the same session while the id reader is still open. Compared with
    ''' GetFolderIdToSearch, it adds an OBJECTTYPE search, does not trim classification codes, and
    ''' treats an idConvention of -1 as "all conventions".
    ''' </summary>
    Public Function GetListOfFoldersBy(idConvention As Long, searchType As String, valueToSearch As String, metaName As String, fromFolderId As Long) As SortableBindingList(Of Dossier) Implements IDossierDAL.GetListOfFoldersBy
        Dim result As New SortableBindingList(Of Dossier)
        Dim cmd As SqlCommand = Nothing
        Dim dataReader As SqlDataReader = Nothing

        Dim customWhereStatement As String = String.Empty
        Try
            cmd = CreateMssqlTextCommand("SELECT objet.id FROM objet", Me.DataSourceConnection)
            cmd.CommandTimeout = Parametres.CommandTimeOutSelect
            MyBase.Session.BindToTransaction(cmd)

            ' Only -1 removes the convention filter. Any other value, including 0, filters on that
            ' convention id.
            If idConvention <> -1 Then

                customWhereStatement = " where objet.idconvention = @idconv and (objet.type = 13 or objet.type = 3 or objet.type = 15) and objet.supprime <> 'O' "

                AddParamToCommand(cmd, "idconv", SqlDbType.BigInt, idConvention)


            Else

                customWhereStatement = " where (objet.type = 13 or objet.type = 3 or objet.type = 15) and objet.supprime <> 'O' "

            End If

            Select Case searchType.ToUpper
                Case "TITLE"
                    customWhereStatement += " AND objet.TITREUPPER = @title " & _
                                        " COLLATE French_CI_AI"
                    AddParamToCommand(cmd, "title", SqlDbType.VarChar, valueToSearch.ToUpper)

                Case "METADATA"
                    cmd.CommandText += " inner join GED_INSTANCEMETADONNEE ON objet.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE "
                    customWhereStatement += " AND GED_INSTANCEMETADONNEE.TITREUPPER = @metaTitle and GED_INSTANCEMETADONNEE.VALEURUPPER = @metavalue " & _
                                            " COLLATE French_CI_AI"
                    AddParamToCommand(cmd, "metaTitle", SqlDbType.VarChar, metaName.ToUpper)
                    AddParamToCommand(cmd, "metavalue", SqlDbType.VarChar, valueToSearch.ToUpper)

                Case "OBJECTID"
                    customWhereStatement += " AND objet.ID = @id"
                    AddParamToCommand(cmd, "id", SqlDbType.BigInt, CLng(valueToSearch))

                Case "CLASSIFICATION"
                    cmd.CommandText += " INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET INNER JOIN" & _
                                      " CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID "
                    customWhereStatement += " AND UPPER(CODECLASSIFICATION.CODE) = @codeClass" & _
                                            " COLLATE French_CI_AI"
                    AddParamToCommand(cmd, "codeClass", SqlDbType.VarChar, valueToSearch.ToUpper)

                Case "OBJECTTYPE"
                    customWhereStatement += " AND objet.TYPE = @type"
                    ' This test is added on top of the fixed type filter above. Asking for a type
                    ' other than 3, 13 or 15 therefore returns an empty list.
                    AddParamToCommand(cmd, "type", SqlDbType.BigInt, CLng(valueToSearch))
            End Select

            If fromFolderId > 0 Then
                customWhereStatement += " AND objet.IDPARENT = @idParent"
                AddParamToCommand(cmd, "idParent", SqlDbType.BigInt, fromFolderId)
            End If

            cmd.CommandText += customWhereStatement + " ORDER BY ID"

            Dim idFolder As Long
            dataReader = cmd.ExecuteReader
            While dataReader.Read
                idFolder = dataReader.GetInt64(dataReader.GetOrdinal("id"))
                ' Makes one extra lookup per matching id. The result keeps the id order from ORDER
                ' BY ID.
                result.Add(Dossier.GetDossier(idFolder, MyBase.Session))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListOfFoldersBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListOfFoldersBy") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Finds non-deleted folders of type 3 or 13 in the convention whose uppercase title contains
    ''' the value, then loads each through Dossier.GetDossier. For example, "rapport" is sent as
    ''' "%RAPPORT%". Type 15 is not included here, and a positive fromFolderId limits the search to
    ''' direct children.
    ''' </summary>
    Public Function GetListOfFoldersByTitle(idConvention As Long, valueToSearch As String, fromFolderId As Long) As SortableBindingList(Of Dossier) Implements IDossierDAL.GetListOfFoldersByTitle
        Dim result As New SortableBindingList(Of Dossier)
        Dim cmd As SqlCommand = Nothing
        Dim dataReader As SqlDataReader = Nothing

        Dim customWhereStatement As String = " where objet.idconvention = @idconv and (objet.type = 13 or objet.type = 3) and objet.supprime <> 'O' "

        Try
            cmd = CreateMssqlTextCommand("SELECT objet.id FROM objet ", Me.DataSourceConnection)
            cmd.CommandTimeout = Parametres.CommandTimeOutSelect

            MyBase.Session.BindToTransaction(cmd)

            AddParamToCommand(cmd, "idconv", SqlDbType.BigInt, idConvention)
            customWhereStatement += " AND objet.TITREUPPER LIKE @title " & _
                                    " COLLATE French_CI_AI"
            AddParamToCommand(cmd, "title", SqlDbType.VarChar, "%" & valueToSearch.ToUpper & "%")

            If fromFolderId > 0 Then
                customWhereStatement += " AND objet.IDPARENT = @idParent"
                AddParamToCommand(cmd, "idParent", SqlDbType.BigInt, fromFolderId)
            End If

            cmd.CommandText += customWhereStatement + " ORDER BY ID"

            Dim idFolder As Long
            dataReader = cmd.ExecuteReader
            While dataReader.Read
                idFolder = dataReader.GetInt64(dataReader.GetOrdinal("id"))
                result.Add(Dossier.GetDossier(idFolder, MyBase.Session))
            End While

        Catch ex As Exception
            ' Logs and then throws on one line, following the same wrapping rule as the other
            ' methods.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListOfFoldersByTitle'", ex) : Throw New DALException(String.Format(ERRORMESSAGE, "GetListOfFoldersByTitle") + ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()

            If Not dataReader Is Nothing Then
                If Not dataReader.IsClosed Then
                    dataReader.Close()
                End If
            End If
        End Try
        Return result
    End Function
End Class
