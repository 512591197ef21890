' Reads and writes folder (Dossier) records in Oracle for the IDossierDAL interface, where each
' folder is a Dossier row joined on objetid to an objet row. Each command built here runs on the
' session's connection and is bound to the session before it executes. Writes open and commit
' their own transaction only when the session has none; otherwise they join the caller's
' transaction. Rows become Dossier objects through two builders: the full one loads the objet
' properties afterwards with FetchObjet, and the Simple one reads them from the joined row. The
' search methods build a WHERE clause from a search type and add bind parameters in placeholder
' order, and most failures are logged and rethrown as DALException.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text
Imports DossierVirtuelTypes
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client

''' <summary>
''' Implémentation concrête (Oracle) de l'interface IDossierDAL
''' </summary>
Public Class OracleDossierDAL
    Inherits OracleObjetDAL
    Implements IDossierDAL

#Region " Private variables "

    ''' <summary>
    ''' One logger is shared by every instance; the catch blocks below log failures to it before
    ''' wrapping them.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region " SQL Commands "
    ' SQL SELECT commands
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Dossier columns without the objet table. The key comes first because
    ''' CreateDossierObjectFromDataReader reads the ID from ordinal 0 and finds the other columns by
    ''' name.
    ''' </summary>
    Private Const SQLFETCHDOSSIER As String = "SELECT objetID, verrouflag, verrouilleLe, verrouillePar, dateouverture, datefermeture, anneefinanciere, typedossier, iddossier, iddrive, isdriveitem , isonedrivefolder FROM Dossier"
    ''' <summary>
    ''' Lists folders whose objet row is flagged deleted ('O') and that have a non-null iddossier.
    ''' objetID stays first so the ID is still read from ordinal 0, and the row builder does not
    ''' read the extra SUPPRIME column.
    ''' </summary>
    Private Const SQLFETCHDOSSIERSUPPRIME As String = "SELECT objetID, verrouflag, verrouilleLe, verrouillePar, dateouverture, datefermeture, anneefinanciere, typedossier, iddossier, iddrive, isdriveitem , isonedrivefolder , SUPPRIME FROM Dossier inner join OBJET ON objet.id = dossier.objetid where SUPPRIME = 'O' and IDDOSSIER is not null"



    ''' <summary>
    ''' Same columns taken through the objet join, so the key column is named id; it still sits at
    ''' ordinal 0, where the full builder expects it.
    ''' </summary>
    Private Const SQLFETCHDOSSIERENFANT As String = "SELECT id, verrouflag, verrouilleLe, verrouillePar, dateouverture, datefermeture, anneefinanciere, typedossier, iddossier, iddrive, isdriveitem , isonedrivefolder FROM objet INNER JOIN Dossier ON objet.id = dossier.objetid"

    ''' <summary>
    ''' The joined query returns both the Dossier and the objet columns in one row, so
    ''' CreateDossierObjectFromDataReaderSimple can fill the whole Dossier without a second query.
    ''' GetDossierSimple appends its WHERE clause to it.
    ''' </summary>
    Private Const SQLFETCHDOSSIERSIMPLE As String = "SELECT id, verrouflag, verrouilleLe, verrouillePar, dateouverture, datefermeture, anneefinanciere, typedossier, idparent, modifiele, creele, titre, description, creepar, modifiepar, type, objetsecuresid, idConvention, Icone, Supprime, iduniteadministrative, idconfidentiality, iddossier, iddrive, isdriveitem , isonedrivefolder FROM objet INNER JOIN Dossier ON objet.id = dossier.objetid"

    Private Const SQLFETCHENFANTDOSSIER As String = "SELECT id, type, titre, modifieLe, modifiePar FROM objet"

    Private Const SQLFETCHDOSSIERCLASSIFICATION As String = "SELECT objet.ID, CODECLASSIFICATION.CODE FROM objet INNER JOIN CALENDRIER ON objet.id = CALENDRIER.idOBJET INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID"


#End Region

#Region " IDossierDAL Implementation "

    ''' <summary>
    ''' Récupère un dossier selon l'ID passé en paramètre
    ''' </summary>
    ''' <param name="dossierID">ID du dossier à récupérer</param>
    ''' <returns>Une instance du type Dossier</returns>
    ''' <exception cref="DALException">Levée lorsqu'une erreur survient lors de la récupération</exception>
    ''' <exception cref="ArgumentException">Exception levée si le dossier ID fourni est invalide</exception>
    Private Function GetDossier(ByVal dossierID As Long) As Dossier Implements IDossierDAL.GetDossier
        ' This is assigned only when a row is read; the not-found path throws instead, so the
        ' Return below is reached only after an assignment.
        Dim dossierInstance As Dossier
        Dim dataReader As OracleDataReader = Nothing

        '  executer la requete pour obtenir les attributs d'un dossier donne
        Dim cmd As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT objetID, verrouflag, verrouilleLe, verrouillePar, dateouverture, datefermeture, anneefinanciere, typedossier, iddossier, iddrive, isdriveitem , isonedrivefolder FROM Dossier WHERE Objetid = :IdObjet", Me.DataSourceConnection)
        Me.Session.BindToTransaction(cmd)
        OracleCommon.AddParamToCommand(cmd, "IdObjet", OracleDbType.Int64, dossierID)

        Try
            ' SingleRow tells the provider that at most one row is wanted; objetid names a single
            ' folder, and only the first row is read anyway.
            dataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dataReader.Read() Then
                ' The full builder calls FetchObjet while this reader is still open, so one lookup
                ' costs a further query for the objet properties.
                dossierInstance = CreateDossierObjectFromDataReader(dataReader)
            Else
                ' A missing row throws RecordInexistantException inside the Try. The next Catch
                ' rethrows it unchanged, so callers can tell absence from failure, and it is not
                ' logged.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au dossier ID #" & dossierID)
            End If
        Catch notFoundEx As RecordInexistantException
            Throw
        Catch ex As Exception
            ' Any other failure, such as a column the builder cannot convert, is logged and
            ' wrapped. The message is ERRORMESSAGE filled with the method name, followed by the
            ' original message.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossier") & ex.Message, ex)
        Finally
            ' The IsClosed test skips a reader that never opened or is already closed; the command
            ' is disposed after it either way.
            If ((Not dataReader Is Nothing) AndAlso (Not dataReader.IsClosed)) Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If ((Not cmd Is Nothing)) Then cmd.Dispose()
        End Try
        Return dossierInstance
    End Function


    ''' <summary>
    ''' Récupère un dossier selon le type d'ID 365 passé en paramètre
    ''' </summary>
    ''' <param name="microsoft365ID">ID 365 du dossier à récupérer</param>
    ''' <returns>Une instance du type Dossier</returns>
    ''' <exception cref="DALException">Levée lorsqu'une erreur survient lors de la récupération</exception>
    ''' <exception cref="ArgumentException">Exception levée si le dossier ID fourni est invalide</exception>
    Private Function GetDossier365(ByVal microsoft365ID As String) As Dossier Implements IDossierDAL.GetDossier365
        Dim dossierInstance As Dossier
        Dim dataReader As OracleDataReader = Nothing

        '  executer la requete pour obtenir les attributs d'un dossier donne
        Dim cmd As OracleCommand = OracleCommon.CreateOracleTextCommand("SELECT objetID, verrouflag, verrouilleLe, verrouillePar, dateouverture, datefermeture, anneefinanciere, typedossier, iddossier, iddrive, isdriveitem , isonedrivefolder FROM Dossier WHERE iddossier = :microsoft365ID", Me.DataSourceConnection)
        Me.Session.BindToTransaction(cmd)
        ' The lookup key is the iddossier text column instead of objetid. If several rows share
        ' that value, SingleRow and the single Read return only the first one the database yields.
        OracleCommon.AddParamToCommand(cmd, "microsoft365ID", OracleDbType.Varchar2, microsoft365ID)

        Try
            dataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dataReader.Read() Then
                dossierInstance = CreateDossierObjectFromDataReader(dataReader)
            Else
                ' Not found is reported as in GetDossier, with the searched iddossier value in the
                ' message.
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au dossier 365 ID #" & microsoft365ID)
            End If
        Catch notFoundEx As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossier365'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossier365") & ex.Message, ex)
        Finally
            If ((Not cmd Is Nothing)) Then cmd.Dispose()
            If ((Not dataReader Is Nothing) AndAlso (Not dataReader.IsClosed)) Then dataReader.Close()
        End Try
        Return dossierInstance
    End Function


    ''' <summary>
    ''' Cette fonction retourne la liste des dossiers 365 supprimés
    ''' </summary>
    ''' <returns>Une liste de dossiers</returns>
    Private Function GetDossier365Supprimes() As List(Of Dossier) Implements IDossierDAL.GetDossier365Supprimes
        ' The list starts empty and is returned empty when no deleted folder has an iddossier.
        Dim dossierListInstance As New List(Of Dossier)
        Dim dataReader As OracleDataReader = Nothing

        Dim cmd As OracleCommand = OracleCommon.CreateOracleTextCommand(SQLFETCHDOSSIERSUPPRIME, DataSourceConnection)
        Me.Session.BindToTransaction(cmd)

        'ExecuteReader
        Try
            ' Each row goes through the full builder, so every deleted folder costs a FetchObjet
            ' lookup while this reader stays open.
            dataReader = cmd.ExecuteReader()
            While dataReader.Read()
                dossierListInstance.Add(CreateDossierObjectFromDataReader(dataReader))
            End While
        Catch notFoundEx As RecordInexistantException
            ' A RecordInexistantException raised while building a row passes through unchanged.
            ' Every other error is logged and becomes a DALException.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossier365Supprimes'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossier365Supprimes") & ex.Message, ex)
        Finally
            If (Not cmd Is Nothing) Then cmd.Dispose()
            If ((Not dataReader Is Nothing) AndAlso (Not dataReader.IsClosed)) Then dataReader.Close()
        End Try
        Return dossierListInstance
    End Function

    ''' <summary>
    ''' Récupère un dossier selon l'ID passé en paramètre
    ''' </summary>
    ''' <param name="dossierID">ID du dossier à récupérer</param>
    ''' <returns>Une instance du type Dossier</returns>
    ''' <exception cref="DALException">Levée lorsqu'une erreur survient lors de la récupération</exception>
    ''' <exception cref="ArgumentException">Exception levée si le dossier ID fourni est invalide</exception>
    Private Function GetDossierSimple(ByVal dossierID As Long) As Dossier Implements IDossierDAL.GetDossierSimple
        Dim dossierInstance As Dossier
        Dim cmd As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing

        '  executer la requete pour obtenir les attributs d'un dossier donne
        cmd = New OracleCommand
        cmd.CommandType = Data.CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Me.Session.BindToTransaction(cmd)
        ' The filter is on objetid, the join column, and the ID is bound as a 64-bit integer.
        cmd.CommandText = SQLFETCHDOSSIERSIMPLE & " WHERE Objetid = :IdObjet"
        OracleCommon.AddParamToCommand(cmd, "IdObjet", OracleDbType.Int64, dossierID)

        Try
            dataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dataReader.Read() Then
                ' The Simple builder reads the objet columns from this same row and does not call
                ' FetchObjet, so no second query runs.
                dossierInstance = CreateDossierObjectFromDataReaderSimple(dataReader)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au dossier ID #" & dossierID)
            End If
        Catch notFoundEx As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierSimple'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierSimple") & ex.Message, ex)
        Finally
            If ((Not dataReader Is Nothing) AndAlso (Not dataReader.IsClosed)) Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If ((Not cmd Is Nothing)) Then cmd.Dispose()
        End Try
        Return dossierInstance
    End Function

    ''' <summary>
    ''' Cette fonction Retourne la liste des objets enfants d'un parent donné, ayant un ID égal à la variable idParent.
    ''' </summary>
    Private Function GetObjetEnfantList(ByVal idParent As Long) As ObjetEnfantDossierlist Implements IDossierDAL.GetObjetEnfantList
        ' Selects the direct children of idParent that are not flagged deleted, excluding the
        ' listed type codes. The columns are in the fixed order that
        ' CreateObjetEnfantFromDataReader reads by ordinal, so reordering them breaks the mapping.
        Const sql = "SELECT id, type, titre, modifieLe, modifiePar FROM objet WHERE objet.idParent = :IdParent AND SUPPRIME <> 'O' AND objet.type not in (1, 4, 9, 10)"
        Dim objetList As New ObjetEnfantDossierlist
        Dim cmd As New OracleCommand
        Dim dataReader As OracleDataReader = Nothing
        cmd.CommandType = Data.CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Me.Session.BindToTransaction(cmd)
        cmd.CommandText = sql
        OracleCommon.AddParamToCommand(cmd, "IdParent", OracleDbType.Int64, idParent)

        Try
            dataReader = cmd.ExecuteReader()
            While dataReader.Read
                ' Rows are added in the order the database returns them, since the query has no
                ' ORDER BY.
                objetList.Add(CreateObjetEnfantFromDataReader(dataReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetObjetEnfantList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjetEnfantList") & ex.Message, ex)
        Finally
            If ((Not dataReader Is Nothing) AndAlso (Not dataReader.IsClosed)) Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If ((Not cmd Is Nothing)) Then cmd.Dispose()
        End Try
        Return objetList
    End Function


    ''' <summary>
    ''' Returns the non-deleted children of idParent whose objet type is 3 or 13, as full Dossier
    ''' objects. A parent with no such children yields an empty list.
    ''' </summary>
    Private Function GetDossierEnfantList(ByVal idParent As Long) As DossierList Implements IDossierDAL.GetDossierEnfantList
        Dim dossierList As New DossierList
        Dim cmd As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing

        '  executer la requete pour obtenir les dossiers enfants d'un parent donne
        cmd = OracleCommon.CreateOracleTextCommand("SELECT id, verrouflag, verrouilleLe, verrouillePar, dateouverture, datefermeture, anneefinanciere, typedossier, iddossier, iddrive, isdriveitem , isonedrivefolder FROM objet INNER JOIN Dossier ON objet.id = dossier.objetid WHERE objet.idParent = :IdParent AND (objet.type = 3 or objet.type = 13) AND objet.supprime <> 'O'", Me.DataSourceConnection)
        Me.Session.BindToTransaction(cmd)
        OracleCommon.AddParamToCommand(cmd, "IdParent", OracleDbType.Int64, idParent)

        Try
            dataReader = cmd.ExecuteReader()
            While dataReader.Read()
                ' Each child goes through the full builder, which adds one FetchObjet lookup per
                ' row.
                dossierList.Add(CreateDossierObjectFromDataReader(dataReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierEnfantList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierEnfantList") & ex.Message, ex)
        Finally
            If ((Not dataReader Is Nothing) AndAlso (Not dataReader.IsClosed)) Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If ((Not cmd Is Nothing)) Then cmd.Dispose()
        End Try
        ' The sort on titre runs in memory after the reader is closed, because the query has no
        ' ORDER BY. It runs only on success, since a failure has already thrown.
        dossierList.SortList("titre", ListSortDirection.Ascending)
        Return dossierList
    End Function


    ''' <summary>
    ''' Cette fonction Retourne la liste des dossiers appartenant à une convention donnée
    ''' </summary>
    Private Function GetDossierListByConvention(ByVal idConvention As Long) As DossierList Implements IDossierDAL.GetDossierListByConvention
        Dim dossierList As New DossierList
        Dim cmd As New OracleCommand
        Dim dataReader As OracleDataReader = Nothing

        cmd.CommandType = Data.CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Me.Session.BindToTransaction(cmd)

        ' Uses the same type and deletion filters as GetDossierEnfantList but keys on
        ' idconvention, so folders are returned whatever their parent. Unlike that method, this
        ' list is not sorted.
        cmd.CommandText = "SELECT id, verrouflag, verrouilleLe, verrouillePar, dateouverture, datefermeture, anneefinanciere, typedossier, iddossier, iddrive, isdriveitem , isonedrivefolder FROM objet INNER JOIN Dossier ON objet.id = dossier.objetid WHERE objet.idconvention = :IdConvention AND (objet.type = 3 OR objet.type = 13) AND objet.supprime <> 'O'"
        OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)

        Try
            dataReader = cmd.ExecuteReader()
            While dataReader.Read()
                dossierList.Add(CreateDossierObjectFromDataReader(dataReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierListByConvention'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierListByConvention") & ex.Message, ex)
        Finally
            If ((Not dataReader Is Nothing) AndAlso (Not dataReader.IsClosed)) Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If (Not cmd Is Nothing) Then cmd.Dispose()
        End Try
        Return dossierList
    End Function

    ''' <summary>
    ''' Cette fonction Retourne la liste des dossiers appartenant à une convention donnée
    ''' </summary>
    Private Function GetDossierListByConventionSimple(ByVal idConvention As Long) As DossierList Implements IDossierDAL.GetDossierListByConventionSimple
        Dim dossierList As New DossierList
        Dim cmd As New OracleCommand
        Dim dataReader As OracleDataReader = Nothing

        cmd.CommandType = Data.CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Me.Session.BindToTransaction(cmd)

        ' Also selects the objet columns, so the Simple builder fills each Dossier from this row
        ' alone. This avoids the per-row FetchObjet query that GetDossierListByConvention makes.
        cmd.CommandText = "SELECT id, verrouflag, verrouilleLe, verrouillePar, dateouverture, datefermeture, anneefinanciere, typedossier, idparent, modifiele, creele, titre, description, creepar, modifiepar, type, objetsecuresid, idConvention, Icone, Supprime, iduniteadministrative, idconfidentiality, iddossier, iddrive, isdriveitem , isonedrivefolder FROM objet INNER JOIN Dossier ON objet.id = dossier.objetid WHERE objet.idconvention = :IdConvention AND (objet.type = 3 OR objet.type = 13)  AND objet.supprime <> 'O'"
        OracleCommon.AddParamToCommand(cmd, "IdConvention", OracleDbType.Int64, idConvention)

        Try
            dataReader = cmd.ExecuteReader()
            While dataReader.Read()
                dossierList.Add(CreateDossierObjectFromDataReaderSimple(dataReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierListByConventionSimple'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierListByConventionSimple") & ex.Message, ex)
        Finally
            If ((Not dataReader Is Nothing) AndAlso (Not dataReader.IsClosed)) Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If (Not cmd Is Nothing) Then cmd.Dispose()
        End Try
        Return dossierList
    End Function

#Region " IDossierDAL "


    ''' <summary>
    ''' Créer un nouveau dossier dans le repository
    ''' </summary>
    ''' <param name="newDossier">Une instance du type Dossier</param>
    Private Function InsertDossier(ByVal newDossier As Dossier) As Dossier Implements IDossierDAL.InsertDossier

        ' This is True only when this call opened the transaction. It decides below whether this
        ' method or its caller commits or rolls back.
        Dim commitOnExit As Boolean
        Dim cmd As OracleCommand = Nothing

        ' With no active transaction, one is opened here so the objet row and the Dossier row are
        ' written together or not at all. Inside a caller's transaction, both writes join it and
        ' completion is left to the caller.
        If Me.Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            commitOnExit = True
            Me.Session.BeginTransaction()
        End If

        Try

            With newDossier

                ' sauvegarde l'objet maitre
                Me.SaveObjet(newDossier)

                'insertion dans la table personalise .....................................................
                cmd = New OracleCommand
                ' The objet row has already been saved through SaveObjet, in the same transaction,
                ' before this second command is built.
                cmd.CommandType = System.Data.CommandType.Text
                cmd.Connection = Me.DataSourceConnection
                Me.Session.BindToTransaction(cmd)

                ' Parameters are added in the same order as the VALUES placeholders. A new
                ' OracleCommand binds by position unless BindByName is set, so any change to the
                ' statement must keep that order.
                cmd.CommandText = "INSERT INTO Dossier (objetid, verrouflag, verrouilleLe, verrouillePar, dateOuverture, dateFermeture, anneeFinanciere, typeDossier, iddossier , iddrive, isdriveitem , isonedrivefolder) " & _
                                  "VALUES (:IDObject, :verrouFlag, :verrouilleLe, :verrouillePar, :dateOuverture, :dateFermeture, :anneeFinanciere, :typeDossier, :iddossier, :iddrive, :isdriveitem , :isonedrivefolder)"

                ' newDossier.ID is read only after SaveObjet has run, and it becomes the objetid
                ' that ties this row to the objet row.
                OracleCommon.AddParamToCommand(cmd, "IDObject", OracleDbType.Int64, newDossier.ID)
                ' The lock flag is stored as the character '1' or '0'. The readers test only for
                ' '1', so any other stored value reads back as unlocked.
                If (.EstVerrouille) Then
                    OracleCommon.AddParamToCommand(cmd, "verrouFlag", OracleDbType.Char, "1")
                Else
                    OracleCommon.AddParamToCommand(cmd, "verrouFlag", OracleDbType.Char, "0")
                End If
                ' A date equal to Nothing, the default Date value, is sent as DBNull so the column
                ' stays NULL. The readers skip NULL dates and leave the property at its default,
                ' so an unset date survives a save and reload.
                If (.VerrouilleLe = Nothing) Then
                    OracleCommon.AddParamToCommand(cmd, "verrouilleLe", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "verrouilleLe", OracleDbType.TimeStamp, .VerrouilleLe)
                End If
                OracleCommon.AddParamToCommand(cmd, "verrouillePar", OracleDbType.Varchar2, .VerrouillePar)
                If (.DateOuverture = Nothing) Then
                    OracleCommon.AddParamToCommand(cmd, "dateOuverture", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "dateOuverture", OracleDbType.TimeStamp, .DateOuverture)
                End If
                If (.Datefermeture = Nothing) Then
                    OracleCommon.AddParamToCommand(cmd, "dateFermeture", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "dateFermeture", OracleDbType.TimeStamp, .Datefermeture)
                End If
                OracleCommon.AddParamToCommand(cmd, "anneeFinanciere", OracleDbType.Varchar2, .AnneeFinanciere)
                OracleCommon.AddParamToCommand(cmd, "typeDossier", OracleDbType.Decimal, .TypeDossier)
                OracleCommon.AddParamToCommand(cmd, "iddossier", OracleDbType.Varchar2, .IdDossier)
                OracleCommon.AddParamToCommand(cmd, "iddrive", OracleDbType.Varchar2, .IdDrive)
                ' Booleans are written through OracleCommon.GetCharFromBoolean and read back
                ' through SetBooleanFromChar, so the two helpers must agree on the characters
                ' used.
                OracleCommon.AddParamToCommand(cmd, "isdriveitem", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsDriveItem))
                OracleCommon.AddParamToCommand(cmd, "isonedrivefolder", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsOneDriveFolder))
            End With

            ' insert into database
            cmd.ExecuteNonQuery()

            ' Only a transaction opened by this call is committed here.
            If (commitOnExit) Then
                Me.Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' Only a transaction opened here is rolled back. Inside a caller's transaction, the
            ' caller receives the DALException thrown below and decides what to do.
            If commitOnExit Then
                Me.Session.RollbackTransaction()
            End If
            ' Loggin de l'erreur
            m_logger.Error("Erreur à l'exécution de la fonction 'InsertDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertDossier") & ex.Message, ex)
        Finally
            If (Not cmd Is Nothing) Then cmd.Dispose()
        End Try
        ' The same instance is returned, carrying whatever ID SaveObjet left on it.
        Return newDossier

    End Function

    ''' <summary>
    ''' Mise à jour d'un dossier
    ''' </summary>
    ''' <param name="objDossier">Instance du type Dossier</param>
    Private Sub UpdateDossier(ByVal objDossier As Dossier) Implements IDossierDAL.UpdateDossier
        Dim commitOnExit As Boolean
        Dim cmd As OracleCommand = Nothing

        ' This uses the same ownership rule as InsertDossier: it opens, commits and rolls back
        ' only a transaction it started itself.
        If (Me.Session.TransactionState() = DALSession.TransactionStates.NoTransaction) Then
            commitOnExit = True
            Session.BeginTransaction()
        End If

        Try

            With objDossier

                ' The shared objet row is updated first, in the same transaction, and then the
                ' Dossier row keyed on the same ID.
                Me.UpdateObjet(objDossier, True, True)

                cmd = New OracleCommand()
                cmd.CommandType = System.Data.CommandType.Text
                cmd.Connection = Me.DataSourceConnection
                Me.Session.BindToTransaction(cmd)
                ' Binding by name lets :IDObject be added last for the WHERE clause while the SET
                ' placeholders are added first. With positional binding, the add order would have
                ' to follow the text exactly.
                cmd.BindByName = True
                cmd.CommandText = "UPDATE Dossier SET verrouflag = :verrouFlag, verrouilleLe = :verrouilleLe, verrouillePar = :verrouillePar, dateOuverture = :dateOuverture, dateFermeture = :dateFermeture, anneeFinanciere = :anneeFinanciere, typeDossier = :typeDossier, iddossier = :iddossier, iddrive = :iddrive, isdriveitem = :isdriveitem , isonedrivefolder = :isonedrivefolder  WHERE objetid = :IDObject"
                If (.EstVerrouille = True) Then
                    OracleCommon.AddParamToCommand(cmd, "verrouFlag", OracleDbType.Char, "1")
                Else
                    OracleCommon.AddParamToCommand(cmd, "verrouFlag", OracleDbType.Char, "0")
                End If
                ' As in InsertDossier, a Nothing date is written as NULL, so clearing a date on
                ' the object clears the column.
                If (.VerrouilleLe = Nothing) Then
                    OracleCommon.AddParamToCommand(cmd, "verrouilleLe", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "verrouilleLe", OracleDbType.TimeStamp, .VerrouilleLe)
                End If
                OracleCommon.AddParamToCommand(cmd, "verrouillePar", OracleDbType.Varchar2, .VerrouillePar)
                If (.DateOuverture = Nothing) Then
                    OracleCommon.AddParamToCommand(cmd, "dateOuverture", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "dateOuverture", OracleDbType.TimeStamp, .DateOuverture)
                End If
                If (.Datefermeture = Nothing) Then
                    OracleCommon.AddParamToCommand(cmd, "dateFermeture", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(cmd, "dateFermeture", OracleDbType.TimeStamp, .Datefermeture)
                End If
                OracleCommon.AddParamToCommand(cmd, "anneeFinanciere", OracleDbType.Varchar2, .AnneeFinanciere)
                OracleCommon.AddParamToCommand(cmd, "typeDossier", OracleDbType.Decimal, .TypeDossier)
                OracleCommon.AddParamToCommand(cmd, "iddossier", OracleDbType.Varchar2, .IdDossier)
                OracleCommon.AddParamToCommand(cmd, "iddrive", OracleDbType.Varchar2, .IdDrive)
                OracleCommon.AddParamToCommand(cmd, "isdriveitem", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsDriveItem))
                OracleCommon.AddParamToCommand(cmd, "isonedrivefolder", OracleDbType.Varchar2, OracleCommon.GetCharFromBoolean(.IsOneDriveFolder))
                OracleCommon.AddParamToCommand(cmd, "IDObject", OracleDbType.Int64, .ID)
            End With
            ' If no Dossier row has this objetid, the UPDATE changes nothing and raises no error,
            ' because the affected row count is not checked.
            cmd.ExecuteNonQuery()

            If (commitOnExit = True) Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' The rollback applies only when this call opened the transaction.
            If (commitOnExit = True) Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDossier") & ex.Message, ex)
        Finally
            If (Not cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Suppression d'un dossier
    ''' </summary>
    Private Sub DeleteDossier(ByVal obj As GEDObjet) Implements IDossierDAL.DeleteDossier
        Try
            ' Deletion is left to the base DeleteObjet. This method opens no transaction and
            ' issues no Dossier-specific statement.
            Me.DeleteObjet(obj)
        Catch daoEx As DALException
            ' A DALException from DeleteObjet is rethrown as is, so it is neither logged again nor
            ' wrapped a second time.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDossier") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Suppression permanente d'un dossier
    ''' </summary>
    Private Sub DeleteDossierPermanently(ByVal obj As GEDObjet) Implements IDossierDAL.DeleteDossierPermanently
        Dim commitOnExit As Boolean
        ' This uses the same ownership rule as the write methods, so the reference deletion and
        ' the object deletion below succeed or fail together when this call owns the transaction.
        If (Me.Session.TransactionState() = DALSession.TransactionStates.NoTransaction) Then
            commitOnExit = True
            Session.BeginTransaction()
        End If
        Try
            ' Loads, on the same session, the ObjetRef entries that GetObjetRefObjet1 finds for
            ' this object's ID.
            Dim listFilsOriginalParent As ObjetRefList = ObjetRefList.GetObjetRefObjet1(Me.Session, obj.ID)
            If listFilsOriginalParent IsNot Nothing AndAlso listFilsOriginalParent.Count > 0 Then
                ' Only the entry at index 0 is deleted. A Nothing or empty list skips this step
                ' and goes straight to the permanent deletion.
                Dim filOriginalParent As ObjetRef = listFilsOriginalParent(0)
                If filOriginalParent IsNot Nothing Then filOriginalParent.Delete(Me.Session)
            End If

            ' Supprime l'objet principal
            Me.DeleteObjetPermanently(obj)
            ' The commit covers both the reference deletion and DeleteObjetPermanently.
            If (commitOnExit = True) Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' A failure in either step undoes both when this call opened the transaction.
            If (commitOnExit = True) Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDossierPermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDossierPermanently") & ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Restauration d'un dossier
    ''' </summary>
    Private Sub RestoreDossier(ByVal obj As GEDObjet) Implements IDossierDAL.RestoreDossier
        Try
            ' Restore is delegated to the base RestoreObjet. Every exception, a DALException
            ' included, is logged and wrapped in a new DALException.
            Me.RestoreObjet(obj)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreDossier") & ex.Message, ex)
        End Try
    End Sub

#End Region
    '////////////////////////////////////////////////////////////////////////////////////
#Region "Recherche de dossiers"

    ' Sert à trouver un dossier avec un critère
    Private Function GetFolderIdToSearch(idConvention As Long, searchType As String, valueToSearch As String, metaName As String, fromFolderId As Long, typesList As Integer()) As Long Implements IDossierDAL.GetFolderIdToSearch
        ' This stays 0 when nothing matches, so callers get 0 rather than an exception for an
        ' empty search.
        Dim folderId As Long
        Dim cmd As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing
        ' The base filter limits the search to one convention and to objects not flagged deleted;
        ' every other criterion is appended to it with AND.
        Dim whereParameter As String = " where objet.idconvention = :idconv and objet.supprime <> 'O'"
        ' An empty typesList adds no type filter, so objects of any type in the convention can
        ' match.
        If typesList.Count > 0 Then
            Dim lstType As New StringBuilder

            ' Filtre selon les types reçus
            For Each type As Long In typesList
                ' The types become an OR chain in parentheses, appended to the SQL text rather
                ' than bound. For example, {3, 13} yields AND (objet.type = 3 OR objet.type = 13).
                If lstType.Length > 0 Then lstType.Append(" OR ")
                lstType.Append("objet.type = " & type.ToString)
            Next
            whereParameter &= " AND (" & lstType.ToString & ")"
        End If

        cmd = New OracleCommand
        cmd.CommandType = Data.CommandType.Text
        cmd.Connection = Me.DataSourceConnection
        Me.Session.BindToTransaction(cmd)
        ' The select timeout comes from Parametres.CommandTimeOutSelect and is not the provider
        ' default.
        cmd.CommandTimeout = Parametres.CommandTimeOutSelect

        cmd.CommandText = "SELECT objet.id FROM objet"
        Try
            ' Parameters are added in the order their placeholders appear in the final text:
            ' idconv, then the search value or values, then idParent. This order matters because a
            ' new OracleCommand binds by position by default.
            OracleCommon.AddParamToCommand(cmd, "idconv", OracleDbType.Int64, idConvention)
            ' searchType is upper-cased, so 'title' and 'Title' both select the TITLE branch. An
            ' unrecognised value adds no criterion, and the lowest-ID object passing the
            ' convention and type filters is returned.
            Select Case searchType.ToUpper
                Case "TITLE"
                    ' NLSSORT with generic_m_ai compares without regard to case or accents, and
                    ' both sides are upper-cased as well. For example, a title 'Réunion' matches a
                    ' search for 'reunion'. This is an equality test, not a contains match.
                    whereParameter &= " AND NLSSORT(UPPER(OBJET.TITRE),'nls_sort = generic_m_ai') = (NLSSORT(:title, 'nls_sort = generic_m_ai'))"
                    OracleCommon.AddParamToCommand(cmd, "title", OracleDbType.Varchar2, valueToSearch.ToUpper)
                Case "METADATA"
                    ' The join requires both the metadata title and the value to match. An object
                    ' with several matching metadata rows can appear more than once, but only the
                    ' first row is kept below.
                    cmd.CommandText &= " inner join GED_INSTANCEMETADONNEE ON objet.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE "
                    ' Only the first 900 characters of VALEURE are compared, so a 1,000-character
                    ' value matches when its first 900 characters equal the search text.
                    whereParameter &= " AND NLSSORT(UPPER(GED_INSTANCEMETADONNEE.TITRE),'nls_sort = generic_m_ai') = (NLSSORT(:metaTitle, 'nls_sort = generic_m_ai')) and NLSSORT(UPPER(SUBSTR(VALEURE,1,900)),'nls_sort = generic_m_ai') = (NLSSORT(:metavalue, 'nls_sort = generic_m_ai'))"
                    OracleCommon.AddParamToCommand(cmd, "metaTitle", OracleDbType.Varchar2, metaName.ToUpper)
                    OracleCommon.AddParamToCommand(cmd, "metavalue", OracleDbType.Varchar2, valueToSearch.ToUpper)
                Case "OBJECTID"
                    whereParameter &= " AND objet.ID = :id"
                    ' valueToSearch must parse as a Long. Text such as '12a' throws inside the Try
                    ' and comes back as a DALException. The parsed number is passed as its string
                    ' form to an Int64 parameter.
                    OracleCommon.AddParamToCommand(cmd, "id", OracleDbType.Int64, Long.Parse(valueToSearch).ToString)
                Case "CLASSIFICATION"
                    ' The classification search joins CALENDRIER to CODECLASSIFICATION and trims
                    ' both the stored code and the search text before comparing.
                    ' GetListOfFoldersBy runs the same search without the trim.
                    cmd.CommandText &= " INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID "
                    whereParameter &= " AND NLSSORT(Trim(UPPER(CODECLASSIFICATION.CODE)),'nls_sort = generic_m_ai') = (NLSSORT(:codeClass, 'nls_sort = generic_m_ai')) "
                    OracleCommon.AddParamToCommand(cmd, "codeClass", OracleDbType.Varchar2, valueToSearch.ToUpper.Trim)
            End Select

            ' Jumelle au fromFolderId 
            If fromFolderId > 0 Then
                ' A fromFolderId of 0 or less leaves the parent unrestricted; a positive value
                ' keeps only direct children of that folder.
                whereParameter &= " AND objet.IDPARENT = :idParent"
                OracleCommon.AddParamToCommand(cmd, "idParent", OracleDbType.Int64, fromFolderId)
            End If

            ' Jumelle la condition du where à la requête puis la trie.
            cmd.CommandText = "SELECT id FROM (" & cmd.CommandText & whereParameter & " ORDER BY ID ASC) WHERE rownum = 1"
            ' The query is wrapped so that ORDER BY ID runs in the inner select and rownum = 1
            ' keeps its first row, the lowest matching ID. Oracle assigns rownum before an ORDER
            ' BY in the same select, which is why the sort sits inside.
            dataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If dataReader.Read Then
                folderId = dataReader.GetInt64(dataReader.GetOrdinal("id"))
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetFolderIdToSearch'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetFolderIdToSearch") & ex.Message, ex)
        Finally
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
                dataReader.Dispose()
            End If
            If Not cmd Is Nothing Then cmd.Dispose()
        End Try
        Return folderId
    End Function

#End Region
#Region " Helper Functions "

    ''' <summary>
    ''' Sering de la connexion à la base de données Oracle contenue dans la propriété concrête définie par la classe dérivée
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' Session.Connection is cast to OracleConnection, so a session holding another kind of
            ' connection makes this property throw.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Création d'une instance de type Dossier selon le record Objet passé en paramètre
    ''' </summary>
    ''' <param name="objReader">Curseur devant pointer sur le record à convertir en objet Dossier</param>
    ''' <returns>Une instance de type Dossier</returns>
    Private Function CreateDossierObjectFromDataReader(ByRef objReader As OracleDataReader) As Dossier
        ' The reader must already be positioned on a row by Read; nothing here advances it.
        Dim newDossier As New Dossier
        With objReader
            ' The ID is read by position, so every query feeding this builder must put the key
            ' (objetID or id) first; the other columns are found by name.
            newDossier.ID = .GetInt64(0)
            ' verrouflag is read without a null test, so it must hold a value. Only '1' calls
            ' Verrouiller; any other value leaves the folder unlocked.
            If BaseDAL.EncodeString(.GetString(.GetOrdinal("verrouflag"))) = "1" Then newDossier.Verrouiller()
            ' Nullable columns are tested with IsDBNull first, and a NULL leaves the property at
            ' the value a new Dossier starts with.
            If Not .IsDBNull(.GetOrdinal("verrouilleLe")) Then newDossier.VerrouilleLe = .GetDateTime(.GetOrdinal("verrouilleLe"))
            If Not .IsDBNull(.GetOrdinal("verrouillePar")) Then newDossier.VerrouillePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("verrouillePar")))
            If Not .IsDBNull(.GetOrdinal("dateouverture")) Then newDossier.DateOuverture = .GetDateTime(.GetOrdinal("dateouverture"))
            If Not .IsDBNull(.GetOrdinal("datefermeture")) Then newDossier.Datefermeture = .GetDateTime(.GetOrdinal("datefermeture"))
            If Not .IsDBNull(.GetOrdinal("anneefinanciere")) Then newDossier.AnneeFinanciere = BaseDAL.EncodeString(.GetString(.GetOrdinal("anneefinanciere")))
            ' typedossier is read as a Decimal and converted with CType to DossierVirtuelTypes.bl.
            If Not .IsDBNull(.GetOrdinal("typedossier")) Then newDossier.TypeDossier = CType(.GetDecimal(.GetOrdinal("typedossier")), DossierVirtuelTypes.bl)
            If Not .IsDBNull(.GetOrdinal("iddossier")) Then newDossier.IdDossier = BaseDAL.EncodeString(.GetString(.GetOrdinal("iddossier")))
            If Not .IsDBNull(.GetOrdinal("iddrive")) Then newDossier.IdDrive = BaseDAL.EncodeString(.GetString(.GetOrdinal("iddrive")))
            ' The stored character is turned back into a Boolean by
            ' OracleCommon.SetBooleanFromChar, the reverse of GetCharFromBoolean on write.
            If Not .IsDBNull(.GetOrdinal("isdriveitem")) Then newDossier.IsDriveItem = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("isdriveitem"))))
            If Not .IsDBNull(.GetOrdinal("isonedrivefolder")) Then newDossier.IsOneDriveFolder = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("isonedrivefolder"))))
        End With
        ' Lecture des propriétés de la classe objet
        Me.FetchObjet(newDossier)
        Return newDossier
    End Function

    ''' <summary>
    ''' Fills the Dossier and its objet properties from one joined row and never calls FetchObjet.
    ''' It depends on the column names selected by SQLFETCHDOSSIERSIMPLE and by
    ''' GetDossierListByConventionSimple.
    ''' </summary>
    Private Function CreateDossierObjectFromDataReaderSimple(ByRef objReader As OracleDataReader) As Dossier
        Dim newDossier As New Dossier
        With objReader
            ' Unlike the full builder, this one looks the ID up by the column name id.
            newDossier.ID = .GetInt64(.GetOrdinal("id"))
            If newDossier.ID = 38746 Then
                newDossier.ID = newDossier.ID
            End If
            If BaseDAL.EncodeString(.GetString(.GetOrdinal("verrouflag"))) = "1" Then newDossier.Verrouiller()
            If Not .IsDBNull(.GetOrdinal("verrouilleLe")) Then newDossier.VerrouilleLe = .GetDateTime(.GetOrdinal("verrouilleLe"))
            If Not .IsDBNull(.GetOrdinal("verrouillePar")) Then newDossier.VerrouillePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("verrouillePar")))
            If Not .IsDBNull(.GetOrdinal("dateouverture")) Then newDossier.DateOuverture = .GetDateTime(.GetOrdinal("dateouverture"))
            If Not .IsDBNull(.GetOrdinal("datefermeture")) Then newDossier.Datefermeture = .GetDateTime(.GetOrdinal("datefermeture"))
            If Not .IsDBNull(.GetOrdinal("anneefinanciere")) Then newDossier.AnneeFinanciere = BaseDAL.EncodeString(.GetString(.GetOrdinal("anneefinanciere")))
            If Not .IsDBNull(.GetOrdinal("typedossier")) Then
                newDossier.TypeDossier = CType(.GetDecimal(.GetOrdinal("typedossier")), DossierVirtuelTypes.bl)
            End If
            If Not .IsDBNull(.GetOrdinal("iddossier")) Then newDossier.IdDossier = BaseDAL.EncodeString(.GetString(.GetOrdinal("iddossier")))
            If Not .IsDBNull(.GetOrdinal("iddrive")) Then newDossier.IdDrive = BaseDAL.EncodeString(.GetString(.GetOrdinal("iddrive")))
            If Not .IsDBNull(.GetOrdinal("isdriveitem")) Then newDossier.IsDriveItem = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("isdriveitem"))))
            If Not .IsDBNull(.GetOrdinal("isonedrivefolder")) Then newDossier.IsOneDriveFolder = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(.GetOrdinal("isonedrivefolder"))))

            If Not .IsDBNull(.GetOrdinal("idparent")) Then newDossier.IDParent = .GetInt64(.GetOrdinal("idparent"))
            ' modifiele, creele and idConvention are read without a null test, so every row
            ' reaching this builder must have them. A NULL there raises an exception that the
            ' calling method wraps as a DALException.
            newDossier.ModifieLe = .GetDateTime(.GetOrdinal("modifiele"))
            newDossier.CreerLe = .GetDateTime(.GetOrdinal("creele"))
            If Not .IsDBNull(.GetOrdinal("titre")) Then newDossier.Titre = BaseDAL.EncodeString(.GetString(.GetOrdinal("titre")))
            If Not .IsDBNull(.GetOrdinal("description")) Then newDossier.description = BaseDAL.EncodeString(.GetString(.GetOrdinal("description")))
            If Not .IsDBNull(.GetOrdinal("creepar")) Then newDossier.CreerPar = BaseDAL.EncodeString(.GetString(.GetOrdinal("creepar")))
            If Not .IsDBNull(.GetOrdinal("modifiepar")) Then newDossier.ModifiePar = BaseDAL.EncodeString(.GetString(.GetOrdinal("modifiepar")))
            If Not .IsDBNull(.GetOrdinal("objetsecuresid")) Then newDossier.ObjetSecureSID = BaseDAL.EncodeString(.GetString(.GetOrdinal("objetsecuresid")))
            newDossier.IdConvention = .GetInt64(.GetOrdinal("idConvention"))
            If Not .IsDBNull(.GetOrdinal("Icone")) Then newDossier.NumeroIcone = BaseDAL.EncodeString(.GetString(.GetOrdinal("Icone")))
            If Not .IsDBNull(.GetOrdinal("Supprime")) Then newDossier.Supprime = BaseDAL.EncodeString(.GetString(.GetOrdinal("Supprime")))
            If Not .IsDBNull(.GetOrdinal("iduniteadministrative")) Then newDossier.IdUniteAdministrative = .GetInt64(.GetOrdinal("iduniteadministrative"))
            If Not .IsDBNull(.GetOrdinal("idconfidentiality")) Then newDossier.IdConfidentiality = .GetInt64(.GetOrdinal("idconfidentiality"))
        End With
        Return newDossier
    End Function

    ''' <summary>
    ''' Reads by ordinal, so it depends on the column order id, type, titre, modifieLe, modifiePar
    ''' used in GetObjetEnfantList.
    ''' </summary>
    Private Function CreateObjetEnfantFromDataReader(ByRef objReader As OracleDataReader) As ObjetEnfantDossier
        Dim newObjetEnfant As New ObjetEnfantDossier
        With objReader
            newObjetEnfant.ID = .GetInt64(0)
            ' type is read as an Int32 and cast to GEDObjetTypes; a NULL type leaves the default.
            If Not .IsDBNull(1) Then newObjetEnfant.Type = CType(.GetInt32(1), GEDObjetTypes)
            If Not .IsDBNull(2) Then newObjetEnfant.Titre = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then newObjetEnfant.ModifieLe = .GetDateTime(3)
            If Not .IsDBNull(4) Then newObjetEnfant.ModifiePar = BaseDAL.EncodeString(.GetString(4))
        End With
        Return newObjetEnfant
    End Function


#End Region

#End Region 'IDossierDAL Implementation

#Region "Constructeurs"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "GetListOfFoldersBy"
    ' Sert à obtenir une liste de Dossier selon un critère
    Private Function GetListOfFoldersBy(idConvention As Long, searchType As String, valueToSearch As String, metaName As String, fromFolderId As Long) As SortableBindingList(Of Dossier) Implements IDossierDAL.GetListOfFoldersBy
        ' Returns every matching folder rather than only the first, each one loaded as a full
        ' Dossier; an empty list means no match.
        Dim listFolders As New SortableBindingList(Of Dossier)
        Dim cmd As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing
        Dim whereParameter As String = String.Empty
        Try
            cmd = OracleCommon.CreateOracleTextCommand("SELECT objet.id FROM objet", Me.DataSourceConnection)
            cmd.CommandTimeout = Parametres.CommandTimeOutSelect
            Me.Session.BindToTransaction(cmd)

            ' An idConvention of -1 searches all conventions. Any other value, 0 included, is used
            ' as a filter and bound first as :idconv.
            If idConvention <> -1 Then
                whereParameter = " where objet.idconvention = :idconv and (objet.type = 13 or objet.type = 3 or objet.type = 15) and objet.supprime <> 'O' "
                OracleCommon.AddParamToCommand(cmd, "idconv", OracleDbType.Int64, idConvention)
            Else
                ' Types 3, 13 and 15 are fixed here, whereas GetFolderIdToSearch takes its types
                ' from the caller.
                whereParameter = " where (objet.type = 13 or objet.type = 3 or objet.type = 15) and objet.supprime <> 'O' "
            End If


            Dim id As Long
            ' An unrecognised searchType adds no criterion. With idConvention -1 and no
            ' fromFolderId, the result is then every non-deleted folder of these types.
            Select Case searchType.ToUpper
                Case "TITLE"
                    whereParameter &= " AND NLSSORT(UPPER(OBJET.TITRE),'nls_sort = generic_m_ai') = (NLSSORT(:title, 'nls_sort = generic_m_ai'))"
                    OracleCommon.AddParamToCommand(cmd, "title", OracleDbType.Varchar2, valueToSearch.ToUpper)
                Case "METADATA"
                    cmd.CommandText &= " inner join GED_INSTANCEMETADONNEE ON objet.ID = GED_INSTANCEMETADONNEE.IDOBJETPROPRIETAIRE "
                    whereParameter &= " AND NLSSORT(UPPER(GED_INSTANCEMETADONNEE.TITRE),'nls_sort = generic_m_ai') = (NLSSORT(:metaTitle, 'nls_sort = generic_m_ai')) and NLSSORT(UPPER(SUBSTR(VALEURE,1,900)),'nls_sort = generic_m_ai') = (NLSSORT(:metavalue, 'nls_sort = generic_m_ai'))"
                    OracleCommon.AddParamToCommand(cmd, "metaTitle", OracleDbType.Varchar2, metaName.ToUpper)
                    OracleCommon.AddParamToCommand(cmd, "metavalue", OracleDbType.Varchar2, valueToSearch.ToUpper)
                Case "OBJECTID"
                    whereParameter &= " AND objet.ID = :id"
                    OracleCommon.AddParamToCommand(cmd, "id", OracleDbType.Int64, Long.Parse(valueToSearch).ToString)
                Case "CLASSIFICATION"
                    cmd.CommandText &= " INNER JOIN CALENDRIER ON OBJET.ID = CALENDRIER.IDOBJET INNER JOIN CODECLASSIFICATION ON CALENDRIER.IDCODE = CODECLASSIFICATION.ID "
                    ' Here neither the stored code nor the search value is trimmed, unlike in
                    ' GetFolderIdToSearch.
                    whereParameter &= " AND NLSSORT(UPPER(CODECLASSIFICATION.CODE),'nls_sort = generic_m_ai') = (NLSSORT(:codeClass, 'nls_sort = generic_m_ai')) "
                    OracleCommon.AddParamToCommand(cmd, "codeClass", OracleDbType.Varchar2, valueToSearch.ToUpper)
            End Select

            ' Jumelle au fromFolderId 
            If fromFolderId > 0 Then
                whereParameter &= " AND objet.IDPARENT = :idParent"
                OracleCommon.AddParamToCommand(cmd, "idParent", OracleDbType.Int64, fromFolderId)
            End If


            ' Jumelle la condition du where à la requête puis la trie.
            cmd.CommandText &= whereParameter & " ORDER BY ID"

            ' ORDER BY ID makes the results come back in ascending ID order.
            dataReader = cmd.ExecuteReader
            While dataReader.Read
                id = dataReader.GetInt64(dataReader.GetOrdinal("id"))
                ' Each ID is loaded through Dossier.GetDossier on the same session while this
                ' reader is still open, so n hits cost n further lookups. A failure in any of them
                ' aborts the whole search with a DALException.
                listFolders.Add(Dossier.GetDossier(id, Me.Session))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListOfFoldersBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListOfFoldersBy") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
            End If
        End Try
        Return listFolders
    End Function

    ''' <summary>
    ''' Contains search on the title within one convention. There is no -1 shortcut: idConvention is
    ''' always bound as a filter.
    ''' </summary>
    Public Overloads Function GetListOfFoldersByTitle(idConvention As Long, valueToSearch As String, fromFolderId As Long) As SortableBindingList(Of Dossier) Implements IDossierDAL.GetListOfFoldersByTitle
        Dim listFolders As New SortableBindingList(Of Dossier)
        Dim cmd As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing
        Dim whereParameter As String
        whereParameter = " where objet.idconvention = :idconv and (objet.type = 13 or objet.type = 3) and objet.supprime <> 'O' "

        Try
            cmd = OracleCommon.CreateOracleTextCommand("SELECT objet.id FROM objet", Me.DataSourceConnection)
            cmd.CommandTimeout = Parametres.CommandTimeOutSelect
            Me.Session.BindToTransaction(cmd)
            OracleCommon.AddParamToCommand(cmd, "idconv", OracleDbType.Int64, idConvention)
            ' The search value and the upper-cased title are both converted to US7ASCII to drop
            ' accents, and the value is wrapped in % wildcards for LIKE. Results are limited to
            ' types 13 and 3, unlike GetListOfFoldersBy, which also returns type 15.
            whereParameter &= " AND CONVERT(UPPER(OBJET.TITRE), 'US7ASCII') LIKE '%' || CONVERT(:title, 'US7ASCII') || '%'"
            ' The search value is upper-cased here, and the title is upper-cased in SQL, so both
            ' sides reach the US7ASCII conversion in upper case.
            OracleCommon.AddParamToCommand(cmd, "title", OracleDbType.Varchar2, valueToSearch.ToUpper)

            ' Jumelle au fromFolderId 
            If fromFolderId > 0 Then
                whereParameter &= " AND objet.IDPARENT = :idParent"
                OracleCommon.AddParamToCommand(cmd, "idParent", OracleDbType.Int64, fromFolderId)
            End If

            ' Jumelle la condition du where à la requête puis la trie.
            cmd.CommandText &= whereParameter & " ORDER BY ID"

            Dim id As Long
            dataReader = cmd.ExecuteReader
            While dataReader.Read
                id = dataReader.GetInt64(dataReader.GetOrdinal("id"))
                ' Each hit is loaded through Dossier.GetDossier on the same session, one lookup
                ' per ID, in ascending ID order.
                listFolders.Add(Dossier.GetDossier(id, Me.Session))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListOfFoldersBy'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListOfFoldersBy") & ex.Message, ex)
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            If Not dataReader Is Nothing AndAlso Not dataReader.IsClosed Then
                dataReader.Close()
            End If
        End Try
        Return listFolders
    End Function
#End Region

    ''' <summary>
    ''' Obtient les dossiers pour qui le nom match la critère searchCriteria
    ''' </summary>
    Private Function GetIdDossiersList(idConvention As Long, searchCriteria As String) As IList(Of Long) Implements IDossierDAL.GetIdDossiersList
        ' Returns only IDs and loads no folders; an empty list means no title or description
        ' matched.
        Dim dossiers As New List(Of Long)
        Dim cmd As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing

        Try
            cmd = New OracleCommand
            cmd.CommandType = Data.CommandType.Text
            cmd.Connection = Me.DataSourceConnection
            Me.Session.BindToTransaction(cmd)
            ' The title, the description and searchCriteria are upper-cased and converted to
            ' US7ASCII in SQL, so the contains match ignores case and accents. The
            ' :searchCriteria placeholder appears twice, so its value is added once for each.
            cmd.CommandText = "SELECT id FROM objet WHERE objet.idconvention = :IdConvention AND (objet.type = 3 OR objet.type = 13 OR objet.type = 15) AND objet.supprime <> 'O' AND (CONVERT(UPPER(OBJET.TITRE), 'US7ASCII') LIKE '%' || CONVERT(UPPER(:searchCriteria), 'US7ASCII') || '%' Or CONVERT(UPPER(OBJET.DESCRIPTION), 'US7ASCII') LIKE '%' || CONVERT(UPPER(:searchCriteria), 'US7ASCII') || '%')"

            ' With positional binding, the first parameter fills :IdConvention whatever the case
            ' of its name, and the next two fill the two :searchCriteria placeholders in order.
            OracleCommon.AddParamToCommand(cmd, "idConvention", OracleDbType.Int64, idConvention)
            OracleCommon.AddParamToCommand(cmd, "searchCriteria", OracleDbType.Varchar2, searchCriteria)
            OracleCommon.AddParamToCommand(cmd, "searchCriteria", OracleDbType.Varchar2, searchCriteria)


            ' ORDER BY is added after the parameters, which does not disturb their binding, and
            ' the IDs come back ascending.
            cmd.CommandText = cmd.CommandText & " ORDER BY ID"

            Dim idDocument As Long
            dataReader = cmd.ExecuteReader()

            While dataReader.Read
                idDocument = dataReader.GetInt64(dataReader.GetOrdinal("id"))
                dossiers.Add(idDocument)
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetIdDossiersList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetIdDossiersList") & ex.Message, ex)
        Finally
            If ((Not cmd Is Nothing)) Then cmd.Dispose()

            If ((Not dataReader Is Nothing) AndAlso (Not dataReader.IsClosed)) Then
                dataReader.Close()
            End If
        End Try

        Return dossiers

    End Function

End Class
