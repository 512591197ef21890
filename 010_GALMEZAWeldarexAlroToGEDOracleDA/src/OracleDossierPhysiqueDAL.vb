Imports System
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle

Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Collections.Generic

Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports System.Text

''' <summary>
''' Maps physical folder records between DossierPhysique objects and the Sygid_DossierPhysique table
''' over the session's Oracle connection, while the inherited OracleObjetDAL methods (SaveObjet,
''' UpdateObjet, FetchObjet, DeleteObjet, RestoreObjet) handle the shared objet row. Reads run a
''' SELECT whose column order is fixed, then turn each row into an object through
''' CreateDossierPhysiqueFromDataReader. Writes save the objet part first and the folder row second,
''' inside an implicit transaction when the caller has not opened one. Each command built here is
''' bound to the session's transaction before it runs, and failures are logged and rethrown as
''' DALException.
''' </summary>
Public Class OracleDossierPhysiqueDAL
    Inherits OracleObjetDAL
    Implements IDossierPhysiqueDAL

    ''' <summary>
    ''' Format template whose {0} receives the command name; the caught exception's message is
    ''' appended after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' Column order matters: CreateDossierPhysiqueFromDataReader reads ordinals 0 to 7 in exactly
    ''' this sequence.
    ''' </summary>
    Private Const SQLFETCHDOSSIERPHYSIQUE As String = "SELECT IDDOSSIERPHYSIQUE, VOLUME, DATEOUVERTURE, DATEFERMETURE, " & _
                                            "ANNEEFINANCIERE, NBREETIQUETTE, NBRECHEMISE, REPETITIF FROM SYGID_DOSSIERPHYSIQUE"

    ''' <summary>
    ''' Same eight columns in the same order, joined to objet on objet.id = IdDossierPhysique so
    ''' that callers can filter on objet columns such as idParent, type and SUPPRIME.
    ''' </summary>
    Private Const SQLFETCHDOSSIERLISTE As String = "SELECT IDDOSSIERPHYSIQUE, VOLUME, DATEOUVERTURE, DATEFERMETURE, " & _
                                            "ANNEEFINANCIERE, NBREETIQUETTE, NBRECHEMISE, REPETITIF FROM objet " & _
                                            "INNER JOIN Sygid_DossierPhysique ON objet.id = Sygid_dossierphysique.idDossierPhysique "

    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger

    ''' <summary>
    ''' Reads one folder by ID and fills the objet fields too when loadAllInfos is True. When no row
    ''' matches, a RecordInexistantException reaches the caller unchanged, while any other failure
    ''' is logged and wrapped.
    ''' </summary>
    Public Function GetDossierPhysique(id As Long, loadAllInfos As Boolean) As DossierPhysique Implements IDossierPhysiqueDAL.GetDossierPhysique
        Dim objDataReader As OracleDataReader = Nothing

        Dim objDossier As DossierPhysique
        Dim objDossierListe As New DossierPhysiqueList
        Dim cmd As New OracleCommand

        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection

        ' Runs the read inside whatever transaction the session currently holds, as every command
        ' built in this class does.
        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHDOSSIERPHYSIQUE & " WHERE IdDossierPhysique = :IdDossierPhysique"
        OracleCommon.AddParamToCommand(cmd, "IdDossierPhysique", OracleDbType.Int64, id)

        Try
            ' SingleRow asks the provider for at most one row, and only one Read is done here.
            objDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If objDataReader.Read Then
                objDossier = CreateDossierPhysiqueFromDataReader(objDataReader, loadAllInfos)
            Else
                Throw New RecordInexistantException("Aucun enregistrement ne correspond au dossier physique ID #" & id)
            End If

        Catch ex1 As RecordInexistantException
            ' Rethrown as is so callers can tell a missing record apart from a data-access
            ' failure, which arrives as DALException.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossier'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossier") & ex.Message, ex)
        Finally
            ' The reader and the command are released on both the success and the failure path.
            If objDataReader IsNot Nothing AndAlso Not objDataReader.IsClosed Then
                objDataReader.Close()
                objDataReader.Dispose()
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return objDossier
    End Function

    ''' <summary>
    ''' Inserts the objet row through SaveObjet and then the Sygid_DossierPhysique row keyed on the
    ''' object's ID, and returns the same instance it received.
    ''' </summary>
    Public Function InsertDossierPhysique(newDossierPhysique As DossierPhysique) As DossierPhysique Implements IDossierPhysiqueDAL.InsertDossierPhysique

        Dim implicitTransaction As Boolean

        Dim cmd As OracleCommand = Nothing

        ' When the caller has no transaction, this method opens one and commits or rolls it back
        ' itself. When a transaction is already open, both steps are left to the caller.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            implicitTransaction = True
            Session.BeginTransaction()
        End If

        Try
            Dim objDossier As DossierPhysique = newDossierPhysique

            ' The ID is read only after SaveObjet has run, so any value SaveObjet sets on it is
            ' the one inserted as IdDossierPhysique.
            SaveObjet(newDossierPhysique)

            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = DataSourceConnection

            Session.BindToTransaction(cmd)

            cmd.CommandText = "INSERT INTO Sygid_DossierPhysique " & _
                    "(IDDOSSIERPHYSIQUE, VOLUME, DATEOUVERTURE, DATEFERMETURE, " & _
                    "ANNEEFINANCIERE, NBREETIQUETTE, NBRECHEMISE, REPETITIF) VALUES (:IdDossierPhysique, :Volume, :DateOuverture, :DateFermeture, " & _
                    ":AnneeFinanciere, :NbreEtiquette, :NbreChemise, :Repetitif)"

            OracleCommon.AddParamToCommand(cmd, "IdDossierPhysique", OracleDbType.Int64, objDossier.ID)
            OracleCommon.AddParamToCommand(cmd, "Volume", OracleDbType.Int32, objDossier.Volume)
            ' DateTime.MinValue marks an absent date and is stored as NULL. Reading a NULL leaves
            ' the property at its default, so an unset date survives the round trip as MinValue.
            If objDossier.DateOuverture = DateTime.MinValue Then
                OracleCommon.AddParamToCommand(cmd, "DateOuverture", OracleDbType.Date, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "DateOuverture", OracleDbType.Date, objDossier.DateOuverture)
            End If
            If objDossier.DateFermeture = DateTime.MinValue Then
                OracleCommon.AddParamToCommand(cmd, "DateFermeture", OracleDbType.Date, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "DateFermeture", OracleDbType.Date, objDossier.DateFermeture)
            End If

            OracleCommon.AddParamToCommand(cmd, "AnneeFinanciere", OracleDbType.Varchar2, objDossier.AnneeFinanciere)
            OracleCommon.AddParamToCommand(cmd, "NbreEtiquette", OracleDbType.Int16, objDossier.NbrEtiquette)
            OracleCommon.AddParamToCommand(cmd, "NbreChemise", OracleDbType.Int16, objDossier.NbrChemise)
            OracleCommon.AddParamToCommand(cmd, "Repetitif", OracleDbType.Char, objDossier.Repetitif)

            ' Clears only the local alias; newDossierPhysique still holds the object that is
            ' returned.
            objDossier = Nothing

            cmd.ExecuteNonQuery()

            If implicitTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            ' Rolls back only a transaction this method opened itself, then logs the error and
            ' wraps it.
            If implicitTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'Insert DossierPhysique'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsertDossierPhysique") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return newDossierPhysique
    End Function

    ''' <summary>
    ''' Updates the objet part through UpdateObjet, then rewrites every folder column for the row
    ''' with the object's ID, using the same implicit-transaction rule as InsertDossierPhysique.
    ''' </summary>
    Public Sub UpdateDossierPhysique(objDossierPhysique As DossierPhysique) Implements IDossierPhysiqueDAL.UpdateDossierPhysique

        Dim cmd As OracleCommand = Nothing

        Dim useImplicitTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            useImplicitTransaction = True
            Session.BeginTransaction()
        End If

        Try
            Dim objDossier As DossierPhysique = objDossierPhysique

            UpdateObjet(objDossierPhysique, True, True)

            cmd = New OracleCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = DataSourceConnection

            Session.BindToTransaction(cmd)

            cmd.CommandText = "UPDATE Sygid_DossierPhysique SET " & _
                    "VOLUME=:Volume, DATEOUVERTURE=:DateOuverture, DATEFERMETURE=:DateFermeture, ANNEEFINANCIERE=:AnneeFinanciere, " & _
                    "NBREETIQUETTE = :NbreEtiquette, NBRECHEMISE = :NbreChemise, REPETITIF = :Repetitif " & _
                    "WHERE IDDOSSIERPHYSIQUE = :IdDossierPhysique"

            OracleCommon.AddParamToCommand(cmd, "Volume", OracleDbType.Int32, objDossier.Volume)
            ' Same MinValue-to-NULL rule as on insert, so clearing a date in the object clears the
            ' column.
            If objDossier.DateOuverture = DateTime.MinValue Then

                OracleCommon.AddParamToCommand(cmd, "DateOuverture", OracleDbType.Date, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "DateOuverture", OracleDbType.Date, objDossier.DateOuverture)
            End If
            If objDossier.DateFermeture = DateTime.MinValue Then

                OracleCommon.AddParamToCommand(cmd, "DateFermeture", OracleDbType.Date, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(cmd, "DateFermeture", OracleDbType.Date, objDossier.DateFermeture)
            End If
            OracleCommon.AddParamToCommand(cmd, "AnneeFinanciere", OracleDbType.Varchar2, objDossier.AnneeFinanciere)
            OracleCommon.AddParamToCommand(cmd, "NbreEtiquette", OracleDbType.Int16, objDossier.NbrEtiquette)
            OracleCommon.AddParamToCommand(cmd, "NbreChemise", OracleDbType.Int16, objDossier.NbrChemise)
            OracleCommon.AddParamToCommand(cmd, "Repetitif", OracleDbType.Char, objDossier.Repetitif)
            ' Added last, matching the position of :IdDossierPhysique in the WHERE clause, so the
            ' parameters keep the order of the placeholders.
            OracleCommon.AddParamToCommand(cmd, "IdDossierPhysique", OracleDbType.Int64, objDossier.ID)

            objDossier = Nothing

            cmd.ExecuteNonQuery()

            If useImplicitTransaction Then
                Session.CommitTransaction()
            End If

        Catch ex As Exception
            If useImplicitTransaction Then
                Session.RollbackTransaction()
            End If

            m_logger.Error("Erreur à l'exécution de la fonction 'UpdateDossierPhysique'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "UpdateDossierPhysique") & ex.Message, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to DeleteObjet. A DALException passes through unwrapped, and any other exception
    ''' is logged and wrapped.
    ''' </summary>
    Public Sub DeleteDossierPhysique(obj As GEDObjet) Implements IDossierPhysiqueDAL.DeleteDossierPhysique
        Try
            DeleteObjet(obj)

        Catch ex1 As DALException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDossierPhysique'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDossierPhysique") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the folder for good in a fixed order: its circulations first, then its first objet
    ''' reference link, then the object itself, all in one transaction when the caller has none.
    ''' </summary>
    Public Sub DeleteDossierPhysiquePermanently(obj As GEDObjet) Implements IDossierPhysiqueDAL.DeleteDossierPhysiquePermanently
        Dim useImplicitTrans As Boolean

        ' Faire en sorte que toutes les circulation associés soient effacer aussi avant
        ' vérifier si l'objet a un original, supprimer le lien objetRef avant d'effacer self
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            useImplicitTrans = True
            Session.BeginTransaction()
        End If

        Try

            Dim contexte = New CirculationContexte

            ' The circulation DAL is taken from the factory under the name
            ' "DossierPhysiqueCirculation" with this same session, so its deletions share the
            ' current transaction.
            contexte.Init(CType(GEDEntite.DALFactory.GetDAL(Me.Session, "DossierPhysiqueCirculation"), ICirculationDAL))
            Dim listeCirculation = contexte.ObtenirListCirculationBy(obj.ID)

            ' Each circulation found for the object is deleted by its own ID.
            For Each uneCirculation In listeCirculation
                contexte.SupprimerUneCirculationId(uneCirculation.Id)
            Next


            ' References are looked up with the object as the first side of the link. Only the
            ' first entry in the list is deleted.
            Dim listeObjetRef As ObjetRefList = ObjetRefList.GetObjetRefObjet1(Session, obj.ID)
            If Not listeObjetRef Is Nothing And listeObjetRef.Count > 0 Then
                Dim refObjet = listeObjetRef.Item(0)
                If Not refObjet Is Nothing Then
                    refObjet.Delete(Session)
                End If
            End If


            ' Runs last, after the circulations and the reference link have been removed.
            DeleteObjetPermanently(obj)

            If useImplicitTrans Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If useImplicitTrans Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteDossierPhysiquePermanently'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteDossierPhysiquePermanently") & ex.Message, ex)
        End Try



    End Sub

    ''' <summary>
    ''' Unlike DeleteDossierPhysique, every exception here is wrapped, including a DALException
    ''' thrown by RestoreObjet.
    ''' </summary>
    Public Sub RestoreDossierPhysique(obj As GEDObjet) Implements IDossierPhysiqueDAL.RestoreDossierPhysique
        Try
            RestoreObjet(obj)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'RestoreDossierPhysique'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "RestoreDossierPhysique") & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a DossierPhysique from the current reader row by ordinal. Any NULL column leaves its
    ''' property at the default value.
    ''' </summary>
    Private Function CreateDossierPhysiqueFromDataReader(ByRef objReader As OracleDataReader, loadAllInfos As Boolean) As DossierPhysique
        Dim objDossier As DossierPhysique

        objDossier = New DossierPhysique()

        With objReader 'pour réduire les appels à la fonction CType de datareader lorsqu'on utilise le type propre (ex .GetString(1))

            If Not .IsDBNull(0) Then
                objDossier.IdDossierPhysique = .GetInt64(0)
            End If
            ' ID always mirrors IdDossierPhysique, which FetchObjet and the callers use to
            ' identify the object.
            objDossier.ID = objDossier.IdDossierPhysique

            ' The NUMBER goes through its text form, for example 12 becomes "12" and then 12 as
            ' Long.
            If Not .IsDBNull(1) Then objDossier.Volume = Long.Parse(.GetDecimal(1).ToString())
            If Not .IsDBNull(2) Then objDossier.DateOuverture = .GetDateTime(2)
            If Not .IsDBNull(3) Then objDossier.DateFermeture = .GetDateTime(3)
            ' Text columns pass through BaseDAL.EncodeString before they are assigned.
            If Not .IsDBNull(4) Then objDossier.AnneeFinanciere = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then objDossier.NbrEtiquette = Convert.ToInt32(.GetDecimal(5))
            If Not .IsDBNull(6) Then objDossier.NbrChemise = Convert.ToInt32(.GetDecimal(6))
            ' CChar keeps only the first character of the encoded string.
            If Not .IsDBNull(7) Then objDossier.Repetitif = CChar(BaseDAL.EncodeString(.GetString(7)))
        End With

        ' The objet fields are filled only on request; the list methods always ask for them.
        If loadAllInfos Then
            FetchObjet(objDossier)
        End If

        Return objDossier
    End Function

    ''' <summary>
    ''' Returns the folders directly under idParent whose objet row has type 8 and SUPPRIME = 'N',
    ''' each loaded with full objet information.
    ''' </summary>
    Public Function GetDossierPhysiqueListe(idParent As Long) As DossierPhysiqueList Implements IDossierPhysiqueDAL.GetDossierPhysiqueListe
        Dim objDossier As DossierPhysique
        Dim objDossierListe As New DossierPhysiqueList
        Dim objDataReader As OracleDataReader = Nothing

        Dim cmd As OracleCommand = New OracleCommand

        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = SQLFETCHDOSSIERLISTE & " WHERE objet.idParent = :IdParent AND objet.type = 8 AND SUPPRIME = 'N'"

        OracleCommon.AddParamToCommand(cmd, "IdParent", OracleDbType.Int64, idParent)

        Try
            objDataReader = cmd.ExecuteReader()
            Do While (objDataReader.Read)
                objDossier = CreateDossierPhysiqueFromDataReader(objDataReader, True)
                objDossierListe.Add(objDossier)
            Loop

        Catch objException As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueListe'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueListe") & objException.Message, objException)
        Finally
            If Not objDataReader Is Nothing AndAlso Not objDataReader.IsClosed Then
                objDataReader.Close()
                objDataReader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        ' Sorting happens after the reader is closed. When reading fails, the exception leaves the
        ' method before this point.
        objDossierListe.SortList("titre", ComponentModel.ListSortDirection.Ascending)

        Return objDossierListe
    End Function

    ''' <summary>
    ''' Returns only the IDs of the children with type 7 and SUPPRIME = 'N'; no objects are built.
    ''' For example, three matching rows give a list of three IDs in reader order.
    ''' </summary>
    Public Function GetObjetEnfantPhysiqueListe(idParent As Long) As List(Of Long) Implements IDossierPhysiqueDAL.GetObjetEnfantPhysiqueListe
        Dim listIdEnfant As New List(Of Long)
        Dim objDataReader As OracleDataReader = Nothing

        Dim cmd As OracleCommand = New OracleCommand

        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        Session.BindToTransaction(cmd)
        cmd.CommandText = "SELECT id from objet WHERE objet.idParent = :IdParent AND objet.type in (7) AND SUPPRIME = 'N'"

        OracleCommon.AddParamToCommand(cmd, "IdParent", OracleDbType.Int64, idParent)

        Try
            objDataReader = cmd.ExecuteReader()
            Do While (objDataReader.Read)
                listIdEnfant.Add(objDataReader.GetInt64(0))
            Loop

        Catch objException As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetObjetEnfantPhysiqueListe'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetObjetEnfantPhysiqueListe") & objException.Message, objException)
        Finally
            If Not objDataReader Is Nothing AndAlso Not objDataReader.IsClosed Then
                objDataReader.Close()
                objDataReader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        Return listIdEnfant
    End Function

    ''' <summary>
    ''' Casts the session's connection with DirectCast, so it throws InvalidCastException when the
    ''' session does not hold an OracleConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection As OracleConnection
        Get
            Return DirectCast(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' sqlWhere is appended verbatim after WHERE with no bound parameters, so it must be a complete
    ''' condition over objet or Sygid_DossierPhysique columns. The results are built and sorted the
    ''' same way as in GetDossierPhysiqueListe.
    ''' </summary>
    Public Function GetListeDossiers(sqlWhere As String) As DossierPhysiqueList
        Dim objDossier As DossierPhysique
        Dim objDossierListe As New DossierPhysiqueList()
        Dim objDataReader As OracleDataReader = Nothing
        Dim cmd As New OracleCommand()

        cmd.CommandType = CommandType.Text
        cmd.Connection = DataSourceConnection
        Session.BindToTransaction(cmd)

        cmd.CommandText = SQLFETCHDOSSIERLISTE & " WHERE " & sqlWhere

        Try
            objDataReader = cmd.ExecuteReader()

            Do While (objDataReader.Read)
                objDossier = CreateDossierPhysiqueFromDataReader(objDataReader, True)
                objDossierListe.Add(objDossier)
            Loop

        Catch objException As Exception
            ' Errors are logged and reported under the name 'GetDossierPhysiqueListe'.
            m_logger.Error("Erreur à l'exécution de la fonction 'GetDossierPhysiqueListe'", objException)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetDossierPhysiqueListe") & objException.Message, objException)
        Finally
            If objDataReader IsNot Nothing AndAlso Not objDataReader.IsClosed Then
                objDataReader.Close()
                objDataReader.Dispose()
            End If
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
        End Try

        objDossierListe.SortList("titre", ComponentModel.ListSortDirection.Ascending)

        Return objDossierListe
    End Function

End Class
