' Reads and writes subdivision groups in the SYGID_SUBDGROUPE table, and the links between a group
' and its classification codes in SYGID_CODESUBDGROUPE, through the Oracle connection held by the
' inherited session. Every method builds an OracleCommand on that connection and hands it to the
' session before running it. Failures are logged and rethrown as DALException, except for a
' missing record and a foreign-key failure on delete, which get their own exception types. Two
' private mappers turn reader rows into SubdGroup and CodeClassification objects, so their column
' indices must follow the SELECT lists that feed them. The update, delete and code-list methods
' open and commit their own transaction only when the session has none.
Imports System
Imports System.Collections.Generic
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Oracle.Facades
Imports System.Linq

''' <summary>
''' Classe permettant d'encapsuler tout le code d'accès aux données relatives
''' aux SubdGroupes de classification.
''' </summary>
''' <remarks>
''' </remarks>
Public Class OracleSubdGroupeDAL
    Inherits OracleObjetDAL
    Implements ISubdGroupeDAL

    ''' <summary>
    ''' Format string shared by all error paths: {0} receives the command name, and the caught
    ''' exception's message is appended after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Same column list and order as the other subdivision group SELECTs, so
    ''' CreateSubdGroupeObjectFromDataReader can read by index; ObtenirSubdGroupeListBy starts from
    ''' this text and appends its own WHERE clause.
    ''' </summary>
    Private Const SQLFETCHSUBDGROUPE As String =
        "SELECT IDSUBDGROUPE, IDCONVENTION, DESCRIPTION, TYPE, " +
        "CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM SYGID_SUBDGROUPE"
    Private Const SQLFETCHCODE As String =
        "SELECT CODECLASSIFICATION.ID, CODECLASSIFICATION.IDPARENT, " +
        "CODECLASSIFICATION.IDCONVENTION, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, CODECLASSIFICATION.REMARQUE, " +
        "CODECLASSIFICATION.DESCRIPTEUR, CODECLASSIFICATION.SPECIFIQUE FROM CODECLASSIFICATION, SYGID_CODESUBDGROUPE, " +
        "SYGID_SUBDGROUPE WHERE CODECLASSIFICATION.ID = SYGID_CODESUBDGROUPE.IDCODE AND SYGID_CODESUBDGROUPE.IDSUBDGROUPE = SYGID_SUBDGROUPE.IDSUBDGROUPE "

    ''' <summary>
    ''' Shared by every instance of the class, so all methods log to the same logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Propriété utilisée pour accéder à la connexion Oracle gérée par
    ''' la session.
    ''' </summary>
    Private ReadOnly Property ConnexionOracle() As OracleConnection
        Get
            ' CType on a reference type throws InvalidCastException if the session's connection is
            ' not an OracleConnection, so every method here needs an Oracle-backed session.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Commande permettant d’insérer un nouvelle subdgroupe.
    ''' </summary>
    ''' <param name="newSubdGroupe">Objet de type <see cref="SubdGroup"> contenant les informations nécessaires à l'insertion.</param>
    ''' <returns>id du subdgroupe inséré.</returns>
    ''' <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException"></exception>
    Public Function InsererUnSubdGroupe(ByVal newSubdGroupe As SubdGroup) As Long Implements ISubdGroupeDAL.InsererUnSubdGroupe
        Dim mustCloseTransaction As Boolean
        Dim command As OracleCommand = Nothing
        Try
            command = New OracleCommand() With {
                .CommandType = CommandType.Text,
                .Connection = ConnexionOracle
            }
            Session.BindToTransaction(command)
            ' The anonymous PL/SQL block leaves IDSUBDGROUPE out of the column list, so the
            ' database supplies the key. RETURNING copies that key into the :IDRETURN output bind,
            ' which brings the new id back in the same round trip.
            command.CommandText = " DECLARE IDRETURN NUMBER(16); " _
                                  + "BEGIN INSERT INTO SYGID_SUBDGROUPE " _
                                  + "(IDCONVENTION, DESCRIPTION, TYPE, CREELE, " _
                                  + "CREEPAR, MODIFIELE, MODIFIEPAR) " _
                                  + " values (:IdConvention, :description, :Type, " _
                                  + ":Creele, :CreePar, :Modifiele, :ModifiePar) " _
                                  + "returning IDSUBDGROUPE into :IDRETURN; END; "

            OracleCommon.AddParamToCommand(command, "IdConvention", OracleDbType.Int64, newSubdGroupe.IdConvention)
            OracleCommon.AddParamToCommand(command, "description", OracleDbType.Varchar2, newSubdGroupe.Description)
            ' The enum's integer value is sent as a Char column.
            ' CreateSubdGroupeObjectFromDataReader reverses this with CInt on the string it reads
            ' back, so an enum value 2 is stored as "2" and read back as 2.
            OracleCommon.AddParamToCommand(command, "Type", OracleDbType.Char, CInt(newSubdGroupe.Type))
            ' This call sits before the four audit parameters below read CreerLe, CreerPar,
            ' ModifieLe and ModifiePar. Moving it after them would bind the values from before the
            ' call.
            newSubdGroupe.ModifyDateCreeUserProperties()
            OracleCommon.AddParamToCommand(command, "Creele", OracleDbType.TimeStamp, newSubdGroupe.CreerLe)
            OracleCommon.AddParamToCommand(command, "CreePar", OracleDbType.Varchar2, newSubdGroupe.CreerPar)
            OracleCommon.AddParamToCommand(command, "Modifiele", OracleDbType.TimeStamp, newSubdGroupe.ModifieLe)
            OracleCommon.AddParamToCommand(command, "ModifiePar", OracleDbType.Varchar2, newSubdGroupe.ModifiePar)

            ' The output parameter is added last, after the seven inputs, so the parameter order
            ' matches the order of the placeholders in the block text.
            Dim prmId As New OracleParameter() With {
                .OracleDbType = OracleDbType.Int64,
                .ParameterName = "IDRETURN",
                .Direction = ParameterDirection.Output
            }
            command.Parameters.Add(prmId)
            command.ExecuteNonQuery()
            ' The generated id is written back onto the caller's object, and the Return at the end
            ' reads it from there, so the caller sees it both ways.
            newSubdGroupe.IdSubdGroup = Long.Parse(prmId.Value.ToString())
            If mustCloseTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCloseTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'InsererUnParametres'", ex)
            ' Whatever failed (the insert, the missing output value, or Long.Parse) reaches the
            ' caller as a DALException wrapping the original exception.
            Throw New DALException((String.Format(ERRORMESSAGE, "InsererUnParametres") + ex.Message), ex)
        Finally
            ' Runs on success and on failure; the Nothing check covers a failure in the object
            ' initializer before command was assigned.
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
        Return newSubdGroupe.IdSubdGroup
    End Function

    ''' <summary>
    ''' Commande permettant d’obtenir les informations d’un subdgroupe à partir de son code.
    ''' </summary>
    ''' <param name="idSubdGroupe"></param>
    ''' <returns>Objet de type <see cref="SubdGroup"> contenant les informations nécessaires à l'insertion.</returns>
    ''' <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException"></exception>
    Public Function ObtenirUnSubdGroupe(ByVal idSubdGroupe As Long) As SubdGroup Implements ISubdGroupeDAL.ObtenirUnSubdGroupe
        Dim o As SubdGroup = Nothing
        Dim commande As OracleCommand = New OracleCommand()
        Dim reader As OracleDataReader = Nothing


        commande.CommandType = CommandType.Text
        commande.Connection = ConnexionOracle
        Session.BindToTransaction(commande)

        commande.CommandText =
            "SELECT IDSUBDGROUPE, IDCONVENTION, DESCRIPTION, TYPE, " +
            "CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM SYGID_SUBDGROUPE WHERE IDSUBDGROUPE = :dataid"

        ' The id is bound rather than concatenated into the SQL text, as in every statement in
        ' this class.
        OracleCommon.AddParamToCommand(commande, "dataid", OracleDbType.Int64, idSubdGroupe)

        Try
            ' SingleRow reads at most one row. An id with no row throws RecordInexistantException,
            ' which passes through unwrapped because its Catch comes before the general one. Any
            ' other failure is logged and wrapped in DALException.
            reader = commande.ExecuteReader(CommandBehavior.SingleRow)
            If (reader.Read()) Then
                o = CreateSubdGroupeObjectFromDataReader(reader)
            Else
                ' On a demandé un seul enregistrement et il n'y en a aucun --> Erreur.
                Throw New RecordInexistantException(("There is no record to the data source that corresponds with ID #" & idSubdGroupe & " in table SYGID_SubdGroupe."))
            End If
        Catch RIex As RecordInexistantException
            ' Cette exception est levée volontairement plus haut.
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du SubdGroupe ID #" & idSubdGroupe)
            Throw New DALException((String.Format(ERRORMESSAGE, "ObtenirUnSubdGroupe") + ex.Message), ex)
        Finally
            ' The reader is closed before the command is disposed. The IsClosed test skips a
            ' reader that is already closed, and the Nothing test covers ExecuteReader failing
            ' before reader was assigned.
            If reader IsNot Nothing _
                AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If commande IsNot Nothing Then
                commande.Dispose()
            End If
        End Try
        ' On normal exit o is never Nothing, because the only path that skips the assignment
        ' throws.
        Return o

    End Function

    ''' <summary>
    ''' Commande permettant d’obtenir une liste de subdgroupes pour un réseau donnée.
    ''' </summary>
    ''' <param name="idConvention">Identifiant de la convention sélectionnée.</param>
    ''' <returns>Liste de type <see cref="SubdGroupList"></returns>
    ''' <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException"></exception>
    Public Function ObtenirSubdGroupeList(ByVal idConvention As Long) As SubdGroupList Implements ISubdGroupeDAL.ObtenirSubdGroupeList
        ' The list is created up front, so a convention with no groups returns an empty list
        ' rather than Nothing.
        Dim subdGroupeList As New SubdGroupList
        Dim commande As OracleCommand = New OracleCommand()
        Dim reader As OracleDataReader = Nothing

        commande.CommandType = CommandType.Text
        commande.Connection = ConnexionOracle
        Session.BindToTransaction(commande)

        commande.CommandText =
            "SELECT IDSUBDGROUPE, IDCONVENTION, DESCRIPTION, TYPE, " +
            "CREELE, CREEPAR, MODIFIELE, MODIFIEPAR FROM SYGID_SUBDGROUPE WHERE IDCONVENTION = :dataid"

        OracleCommon.AddParamToCommand(commande, "dataid", OracleDbType.Int64, idConvention)

        Try
            reader = commande.ExecuteReader()
            ' One SubdGroup per row, in the order the database returns them; the query has no
            ' ORDER BY, so that order is not fixed.
            While reader.Read()
                subdGroupeList.Add(CreateSubdGroupeObjectFromDataReader(reader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du premier SubdGroupe ID")
            Throw New DALException((String.Format(ERRORMESSAGE, "ObtenirSubdGroupeList") + ex.Message), ex)
        Finally
            If (reader IsNot Nothing _
               AndAlso Not reader.IsClosed) Then
                reader.Close()
                reader.Dispose()
            End If
            If commande IsNot Nothing Then
                commande.Dispose()
            End If
        End Try
        Return subdGroupeList
    End Function

    ''' <summary>
    ''' Commande permettant d’obtenir une liste de subdgroupes pour un réseau et un critère de recherche donnés.
    ''' </summary>
    ''' <param name="typeSearch">Critère de recherche.</param>
    ''' <param name="textSearch">Texte de recherche.</param>
    ''' <param name="idConvention">Identifiant de la convention sélectionnée.</param>
    ''' <returns>Liste de type <see cref="SubdGroupList"></returns>
    ''' <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException"></exception>
    Public Function ObtenirSubdGroupeListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As SubdGroupList Implements ISubdGroupeDAL.ObtenirSubdGroupeListBy
        Dim subdGroupeList As New SubdGroupList
        Dim commande As OracleCommand = New OracleCommand()
        Dim reader As OracleDataReader = Nothing

        commande.CommandType = CommandType.Text
        commande.Connection = ConnexionOracle
        Session.BindToTransaction(commande)
        ' The statement is built in pieces: the base SELECT, then an optional search filter, then
        ' an optional convention filter.
        commande.CommandText = SQLFETCHSUBDGROUPE

        ' Only the exact strings "Description" and "Type" add a search clause. Both compare the
        ' lowercased column, so the match ignores case.
        If typeSearch = "Description" Then
            commande.CommandText += " WHERE lower(Description) like :textSearch "
        ElseIf typeSearch = "Type" Then
            commande.CommandText += " WHERE lower(type) like :textSearch "
        End If

        If Not typeSearch = "" Then
            ' The search text is lowercased to match lower(column), and a trailing % is added
            ' unless one is already there. So "Abc" binds "abc%" (a prefix match), "ab%" binds
            ' "ab%", and an empty string binds "%", which matches every non-null value.
            If textSearch.Length = 0 OrElse textSearch(textSearch.Length - 1) <> "%" Then
                OracleCommon.AddParamToCommand(commande, "textSearch", OracleDbType.Varchar2, String.Concat(textSearch.ToLower(), "%"))
            Else
                OracleCommon.AddParamToCommand(commande, "textSearch", OracleDbType.Varchar2, textSearch.ToLower())

            End If
        End If

        ' The convention filter extends the WHERE clause added above, or starts one.
        If idConvention <> 0 Then
            ' An idConvention of 0 means no convention filter. Example: typeSearch "Type" with
            ' idConvention 5 appends " AND IDCONVENTION = :IdConvention" after the LIKE clause,
            ' while an empty typeSearch with 5 appends " WHERE IDCONVENTION = :IdConvention" to
            ' the bare SELECT.
            commande.CommandText += If(typeSearch = "Description" OrElse typeSearch = "Type", " AND", " WHERE") & " IDCONVENTION = :IdConvention"
            OracleCommon.AddParamToCommand(commande, "IdConvention", OracleDbType.Int64, idConvention)
        End If

        Try
            reader = commande.ExecuteReader()
            While reader.Read()
                subdGroupeList.Add(CreateSubdGroupeObjectFromDataReader(reader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du premier SubdGroupe ID")
            Throw New DALException((String.Format(ERRORMESSAGE, "ObtenirSubdGroupeList") + ex.Message), ex)
        Finally
            If (reader IsNot Nothing _
               AndAlso Not reader.IsClosed) Then
                reader.Close()
                reader.Dispose()
            End If
            If commande IsNot Nothing Then
                commande.Dispose()
            End If
        End Try

        Return subdGroupeList
    End Function

    ''' <summary>
    ''' Commande permettant de mettre à jour un subdgroupe existantes.
    ''' </summary>
    ''' <param name="MySubdGroupe">Objet de type <see cref="SubdGroup"> contenant les informations nécessaires à la mise à jour.</param>
    ''' <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException"></exception>
    Public Sub MettreAJourUnSubdGroupe(ByVal MySubdGroupe As SubdGroup) Implements ISubdGroupeDAL.MettreAJourUnSubdGroupe
        Dim commande As OracleCommand = Nothing
        Dim mustCloseTransaction As Boolean
        ' If a caller already holds a transaction, this method neither commits nor rolls back and
        ' leaves the outcome to that caller. Otherwise it owns the transaction it opens here and
        ' must close it on every path.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCloseTransaction = True
            Session.BeginTransaction()
        End If
        Try
            commande = New OracleCommand()
            commande.CommandType = CommandType.Text
            commande.Connection = ConnexionOracle
            Session.BindToTransaction(commande)
            ' CREELE and CREEPAR are not in the SET list, so the creation audit written at insert
            ' time stays as it was.
            commande.CommandText =
                "UPDATE SYGID_SUBDGROUPE SET IDCONVENTION = :IdConvention, DESCRIPTION = :description, " +
                "TYPE = :Type, MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar " +
                "WHERE IDSUBDGROUPE = :IdSubdGroup"

            OracleCommon.AddParamToCommand(commande, "IdConvention", OracleDbType.Int64, MySubdGroupe.IdConvention)
            OracleCommon.AddParamToCommand(commande, "description", OracleDbType.Varchar2, MySubdGroupe.Description)
            OracleCommon.AddParamToCommand(commande, "Type", OracleDbType.Char, CInt(MySubdGroupe.Type))
            ' As on insert, this call comes before ModifieLe and ModifiePar are read into
            ' parameters, so the bound values are the ones it leaves on the object.
            MySubdGroupe.ModifyDateModifUserProperties()
            OracleCommon.AddParamToCommand(commande, "Modifiele", OracleDbType.TimeStamp, MySubdGroupe.ModifieLe)
            OracleCommon.AddParamToCommand(commande, "ModifiePar", OracleDbType.Varchar2, MySubdGroupe.ModifiePar)
            ' The key is added last, matching its place at the end of the WHERE clause. An id that
            ' matches no row updates nothing and raises no error, since ExecuteNonQuery's row
            ' count is ignored.
            OracleCommon.AddParamToCommand(commande, "IdSubdGroup", OracleDbType.Int64, MySubdGroupe.IdSubdGroup)
            commande.ExecuteNonQuery()
            If mustCloseTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCloseTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourUnSubdGroupe'", ex)
            Throw New DALException((String.Format(ERRORMESSAGE, "MettreAJourUnSubdGroupe") + ex.Message), ex)
        Finally
            If commande IsNot Nothing Then
                commande.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Commande permettant de supprimer un subdgroupe existante.
    ''' </summary>
    ''' <param name="idSubdGroupe">identifiant du subdgroupe à supprimer.</param>
    ''' <exception cref="GALMEZA.Weldarex.AlroTo.Commun.DAL.DALException"></exception>
    Public Sub SupprimerUnSubdGroupe(ByVal idSubdGroupe As Long) Implements ISubdGroupeDAL.SupprimerUnSubdGroupe
        Dim commande As OracleCommand = Nothing
        Dim mustCloseTransaction As Boolean
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCloseTransaction = True
            Session.BeginTransaction()
        End If
        Try
            commande = New OracleCommand()
            commande.CommandType = CommandType.Text
            commande.Connection = ConnexionOracle
            Session.BindToTransaction(commande)
            ' As with the update, deleting an id that does not exist is not an error.
            commande.CommandText = "DELETE SYGID_SUBDGROUPE WHERE IDSUBDGROUPE = :dataId"
            OracleCommon.AddParamToCommand(commande, "dataId", OracleDbType.Int64, idSubdGroupe)

            commande.ExecuteNonQuery()
            If mustCloseTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCloseTransaction Then
                Session.RollbackTransaction()
            End If
            ' An Oracle message that mentions a constraint name containing "FK_" means other rows
            ' still reference this group. That case is raised as SubdGroupConstraintException
            ' without logging, while any other error is logged and wrapped in DALException.
            If (ex.Message.Contains("FK_")) Then
                Throw New SubdGroupConstraintException(String.Format(ERRORMESSAGE, "SupprimerUnSubdGroupe") + ex.Message, ex)
            Else
                m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUnSubdGroupe'", ex)

                Throw New DALException(String.Format(ERRORMESSAGE, "SupprimerUnSubdGroupe") + ex.Message, ex)
            End If
        Finally
            If commande IsNot Nothing Then
                commande.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Cette méthode permet de récupérer dans un objet SubdGroup les données
    ''' du reader passé en paramètres.
    ''' </summary>
    ''' <param name="objReader">DataReader.</param>
    ''' <returns>Objet de type <see cref="SubdGroup"></returns>
    ''' <remarks></remarks>
    Private Function CreateSubdGroupeObjectFromDataReader(ByRef objReader As OracleDataReader) As SubdGroup
        ' Indices follow the SELECT order IDSUBDGROUPE, IDCONVENTION, DESCRIPTION, TYPE, CREELE,
        ' CREEPAR, MODIFIELE, MODIFIEPAR. The two ids are read without a null check, so a null
        ' there throws; null optional columns leave the property at its default.
        Dim subGroupe As New SubdGroup()
        With objReader
            subGroupe.IdSubdGroup = .GetInt64(0)
            subGroupe.IdConvention = .GetInt64(1)
            If Not .IsDBNull(2) Then subGroupe.Description = BaseDAL.EncodeString(.GetString(2))
            ' TYPE holds the enum's integer as text: "3" becomes CInt 3 and is then cast to
            ' TypeDeSubdivision. Text that is not numeric makes CInt throw.
            If Not .IsDBNull(3) Then subGroupe.Type = CType(CInt(BaseDAL.EncodeString(.GetString(3))), TypeSubdivisionEtSubdGroupe.TypeDeSubdivision)
            If Not .IsDBNull(4) Then subGroupe.CreerLe = .GetDateTime(4)
            If Not .IsDBNull(5) Then subGroupe.CreerPar = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then subGroupe.ModifieLe = .GetDateTime(6)
            If Not .IsDBNull(7) Then subGroupe.ModifiePar = BaseDAL.EncodeString(.GetString(7))
        End With

        Return subGroupe
    End Function

    ''' <summary>
    ''' Méthode permettant de savoir si des calendriers sont associés à un code de classification donné.
    ''' </summary>
    ''' <param name="idGroupeSubd"></param>
    ''' <param name="IdCodeClassification"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsCodeClassificationAssociateWithCalendrier(idGroupeSubd As Long, IdCodeClassification As Long) As Boolean Implements ISubdGroupeDAL.IsCodeClassificationAssociateWithCalendrier
        Dim count As Boolean
        ' Counts the subdivisions of the given group that some calendar with the given code uses
        ' as its uniform, nominative or specific subdivision. Any count above zero means the code
        ' is in use for that group.
        Dim query As String = "SELECT COUNT(sygid_subdivision.idsubdgroupe) FROM sygid_subdivision, calendrier WHERE sygid_subdivision.idsubdgroupe = :IdGroupeSubd AND calendrier.idcode = :IdCode AND (sygid_subdivision.idsubdivision IN(calendrier.IdSubdUniforme, calendrier.IdSubdnominative, calendrier.IdSubdspecifique))"

        Dim command = New OracleCommand(query, ConnexionOracle)
        Session.BindToTransaction(command)

        OracleCommon.AddParamToCommand(command, "IdGroupeSubd", OracleDbType.Int64, idGroupeSubd)
        OracleCommon.AddParamToCommand(command, "IdCode", OracleDbType.Int64, IdCodeClassification)
        Dim nbCalendrier As Decimal = Decimal.Zero

        Try
            ' COUNT returns a number, which is converted through its string form. If parsing
            ' fails, the count stays zero, so the method answers False rather than throwing.
            If Not Decimal.TryParse(command.ExecuteScalar().ToString(), nbCalendrier) Then
                nbCalendrier = Decimal.Zero
            End If
        Catch ex As Exception
            m_logger.Error("Erreur lors de la lecture de calendrier associé au code de classification", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "IsCodeClassificationAssociateWithCalendrier") + ex.Message, ex)
        Finally
            command.Dispose()
        End Try
        ' Example: a count of 2 gives True, and 0 gives False.
        If nbCalendrier > Decimal.Zero Then
            count = True
        Else
            count = False
        End If

        Return count
    End Function

    ''' <summary>
    ''' Mettre à jour une liste de codes de classification.
    ''' </summary>
    ''' <param name="idSubdGroupe"></param>
    ''' <param name="listOfIdCode"></param>
    ''' <remarks></remarks>
    Public Sub MettreAJourListCodeClassification(idSubdGroupe As Long, listOfIdCode As List(Of Long)) Implements ISubdGroupeDAL.MettreAJourListCodeClassification
        Dim mustCloseTransaction As Boolean
        ' Same ownership rule as the update: a transaction is begun here only when the session has
        ' none. The single commit at the end of the insert phase then makes the delete and all
        ' inserts one unit.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            mustCloseTransaction = True
            Session.BeginTransaction()
        End If
        Dim command As OracleCommand = Nothing
        Try
            command = New OracleCommand()
            command.CommandType = CommandType.Text
            command.Connection = ConnexionOracle
            Session.BindToTransaction(command)
            ' The list replaces the group's codes rather than merging with them: every existing
            ' link is deleted first. An empty listOfIdCode therefore leaves the group with no
            ' codes.
            command.CommandText = "DELETE SYGID_CODESUBDGROUPE WHERE IDSUBDGROUPE = :idSubdGroupe"

            OracleCommon.AddParamToCommand(command, "idSubdGroupe", OracleDbType.Int64, idSubdGroupe)
            ' A failure in the delete rolls back an owned transaction and throws, so the insert
            ' phase below never runs.
            command.ExecuteNonQuery()

        Catch ex As Exception
            If mustCloseTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourListCodeClassification'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourListCodeClassification") + ex.Message, ex)
        Finally
            If (command IsNot Nothing) Then
                command.Dispose()
            End If
        End Try

        ' end delete
        Try
            ' The first command was disposed in the Finally above, so a new one is built for the
            ' inserts and reused for every id.
            command = New OracleCommand()
            command.CommandType = CommandType.Text
            command.Connection = ConnexionOracle
            Session.BindToTransaction(command)
            command.CommandText = "INSERT INTO SYGID_CODESUBDGROUPE (IDSUBDGROUPE, IDCODE) values (:idSubdGroupe, :idCode)"

            ' Parameters are cleared and rebound on each pass, one INSERT per element. A duplicate
            ' id in the list runs its own INSERT, and any error it causes ends in the rollback
            ' below.
            For Each idCode As Long In listOfIdCode
                command.Parameters.Clear()
                OracleCommon.AddParamToCommand(command, "idSubdGroupe", OracleDbType.Int64, idSubdGroupe)
                OracleCommon.AddParamToCommand(command, "idCode", OracleDbType.Int64, idCode)
                command.ExecuteNonQuery()
            Next

            ' Reached only after the delete and every insert have succeeded.
            If mustCloseTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If mustCloseTransaction Then
                Session.RollbackTransaction()
            End If
            m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourListCodeClassification'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourListCodeClassification") + ex.Message, ex)
        Finally
            If (command IsNot Nothing) Then
                command.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the classification codes linked to one subdivision group, built row by row with
    ''' CreateCodeFromDataReader. An unknown group or a group with no links gives an empty list, and
    ''' any failure is logged and rethrown as DALException.
    ''' </summary>
    Public Function ObtenirListeCodeClassification(idSubdGroupe As Long) As CodeClassificationList Implements ISubdGroupeDAL.ObtenirListeCodeClassification
        Dim result As New CodeClassificationList
        Dim commande As OracleCommand = Nothing
        Dim reader As OracleDataReader = Nothing
        commande = New OracleCommand()
        commande.CommandType = CommandType.Text
        commande.Connection = ConnexionOracle
        Session.BindToTransaction(commande)
        ' The join goes from the code through the link table to the group, and the last condition
        ' keeps only the requested group. The selected columns must stay in the order
        ' CreateCodeFromDataReader reads by index.
        commande.CommandText =
            "SELECT CODECLASSIFICATION.ID, CODECLASSIFICATION.IDPARENT, " +
            "CODECLASSIFICATION.IDCONVENTION, CODECLASSIFICATION.CODE, CODECLASSIFICATION.TITRE, CODECLASSIFICATION.REMARQUE, " +
            "CODECLASSIFICATION.DESCRIPTEUR, CODECLASSIFICATION.SPECIFIQUE FROM CODECLASSIFICATION, SYGID_CODESUBDGROUPE, " +
            "SYGID_SUBDGROUPE WHERE CODECLASSIFICATION.ID = SYGID_CODESUBDGROUPE.IDCODE AND SYGID_CODESUBDGROUPE.IDSUBDGROUPE = SYGID_SUBDGROUPE.IDSUBDGROUPE " +
            " AND SYGID_SUBDGROUPE.IDSUBDGROUPE = :IdSubdGroup"

        OracleCommon.AddParamToCommand(commande, "IdSubdGroup", OracleDbType.Int64, idSubdGroupe)
        Try
            reader = commande.ExecuteReader()

            ' The query has no ORDER BY, so the codes come back in whatever order the database
            ' returns them.
            While reader.Read()
                Dim myCodeClassification As CodeClassification = CreateCodeFromDataReader(reader)
                result.Add(myCodeClassification)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur ObtenirListeCodeClassification", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirListeCodeClassification") + ex.Message, ex)
        Finally
            If (reader IsNot Nothing _
                AndAlso Not reader.IsClosed) Then
                reader.Close()
                reader.Dispose()
            End If
            If (commande IsNot Nothing) Then
                commande.Dispose()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Créer un object CodeClassification à parir d'un DataReader.
    ''' </summary>
    ''' <param name="objReader"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateCodeFromDataReader(ByRef objReader As OracleDataReader) As CodeClassification
        Dim o As New CodeClassification()
        Dim spec As String

        With objReader
            ' Columns 0 to 4 (ID, IDPARENT, IDCONVENTION, CODE, TITRE) are read without a null
            ' check, so a null in any of them throws. REMARQUE and DESCRIPTEUR are optional.
            o.ID = .GetInt64(0)
            o.IdCodeClassificationParent = .GetInt64(1)
            o.IdConvention = .GetInt64(2)
            o.Code = BaseDAL.EncodeString(.GetString(3))
            o.Titre = BaseDAL.EncodeString(.GetString(4))
            If Not .IsDBNull(5) Then
                o.Remarque = BaseDAL.EncodeString(.GetString(5))
            End If
            If Not .IsDBNull(6) Then
                o.Descripteur = BaseDAL.EncodeString(.GetString(6))
            End If

            ' SPECIFIQUE defaults to "0" when the column is null. Only "0" gives False and any
            ' other text gives True: null gives False, while "1" gives True.
            spec = "0"
            If Not .IsDBNull(7) Then
                spec = BaseDAL.EncodeString(.GetString(7))
            End If
            If spec = "0" Then
                o.Specifique = False
            Else
                o.Specifique = True
            End If

        End With

        Return o
    End Function
End Class
