' Reads and writes groups of administrative units in the Oracle table SYGID_UNITEADMGROUPE, and in
' two link tables that tie those groups to rules and to administrative units. Every command runs
' on the session's connection and is bound to the session transaction through
' Session.BindToTransaction. The insert, update and delete methods defer to a transaction already
' open on the session. All row reads go through one mapper that depends on a fixed column order
' shared by every SELECT of the group table here. The link-table setters replace a set by deleting
' the existing links and then inserting one row per new entry.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client

''' <summary>
''' Oracle implementation of IUniteAdmGroupeDAL. Most methods log failures through the shared logger
''' and rethrow them wrapped in DALException. A missing single record instead surfaces as
''' RecordInexistantException.
''' </summary>
Public Class OracleUniteAdmGroupeDAL
    Inherits OracleObjetDAL
    Implements IUniteAdmGroupeDAL

    ''' <summary>
    ''' Format pattern for wrapped errors: {0} receives the method name, and the inner exception's
    ''' message is appended after the colon. For the delete method this gives "...execute the
    ''' 'SupprimerUneUniteAdmGroupe' command on the Oracle data source: " followed by ex.Message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Base SELECT with no WHERE clause, used by ObtenirUneUniteAdmGroupeListBy, which appends its
    ''' own filters. Its column order must stay the one CreateUniteAdmGroupeObjectFromDataReader
    ''' reads by ordinal.
    ''' </summary>
    Private Const SQLFETCHUNITEADMGROUPE As String = "SELECT IDGROUPEUNITEADM, IDCONVENTION, TITRE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, DETOUVERT FROM SYGID_UNITEADMGROUPE"
    ''' <summary>
    ''' Rule link table name. Instance field initializers run in declaration order, so this field
    ''' must stay above m_InsertGroupesRegle and m_deleteGroupesRegle, which concatenate it. If it
    ''' were moved below them, it would still be Nothing when they are built, and the table name
    ''' would drop out of both statements.
    ''' </summary>
    Private m_groupeRegleTable As String = "SYGID_UNITEADMGROUPEAREGLE"
    ''' <summary>
    ''' One logger shared by all instances of the class.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Casts the session connection to OracleConnection, which throws InvalidCastException if the
    ''' session is on another provider. Used by the methods that build an OracleCommand directly.
    ''' </summary>
    Private ReadOnly Property ConnexionOracle() As OracleConnection
        Get
            Return (CType(Session.Connection, OracleConnection))
        End Get
    End Property

#Region "Constructeur"
    ''' <summary>
    ''' No state is set up here; every field gets its value from its initializer.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

    ''' <summary>
    ''' Insert d'une unité administrative pour une convention
    ''' </summary>
    ''' <param name="NewUniteAdmGroupe">objet UniteAdmGroupe à créer</param>
    Public Sub InsererUneUniteAdmGroupe(ByVal NewUniteAdmGroupe As UniteAdmGroupe) Implements IUniteAdmGroupeDAL.InsererUneUniteAdmGroupe
        ' Inserts one group and writes the key generated by the database back into
        ' NewUniteAdmGroupe.IdUniteAdmGroupe, so the caller's object carries its new id after the
        ' call.
        Dim oraCmd As OracleCommand = Nothing
        Dim ShouldControlTransaction As Boolean

        ' Transaction ownership: a transaction is begun and ShouldControlTransaction set only when
        ' none is open. So the commit below and the rollback in the Catch apply only to a
        ' transaction this method started. Inside a caller's transaction, both are left to the
        ' caller.
        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ShouldControlTransaction = True
            Session.BeginTransaction()
        End If

        Try
            oraCmd = New OracleCommand()
            oraCmd.CommandType = CommandType.Text
            oraCmd.Connection = Me.ConnexionOracle
            Session.BindToTransaction(oraCmd)

            ' An anonymous PL/SQL block is used so that RETURNING ... INTO can hand the new
            ' IDGROUPEUNITEADM to the output bind :IDRETURN. IDGROUPEUNITEADM is absent from the
            ' insert column list, so its value is left to the database.
            oraCmd.CommandText = " DECLARE IDRETURN NUMBER(16); BEGIN " & _
                                "INSERT INTO SYGID_UNITEADMGROUPE " & _
                                "(IDCONVENTION, TITRE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, " & _
                                "INACTIVEDATE, DETOUVERT) " & _
                                "VALUES " & _
                                "(:idConvention, :titre, :description, :Creele, :CreePar, :Modifiele, :ModifiePar," & _
                                " :inactivedate, :detouvert) " & _
                                "returning IDGROUPEUNITEADM into :IDRETURN; END; "

            ' This is a second reference to the caller's object. Setting its id below therefore
            ' changes NewUniteAdmGroupe, and clearing the local afterwards does not affect the
            ' caller.
            Dim oUniteAdmGroupe As UniteAdmGroupe = NewUniteAdmGroupe
            OracleCommon.AddParamToCommand(oraCmd, "idConvention", OracleDbType.Int64, oUniteAdmGroupe.IdConvention)
            OracleCommon.AddParamToCommand(oraCmd, "titre", OracleDbType.Varchar2, oUniteAdmGroupe.Titre)
            OracleCommon.AddParamToCommand(oraCmd, "description", OracleDbType.Varchar2, oUniteAdmGroupe.Description)
            ' Called just before CreerLe, CreerPar, ModifieLe and ModifiePar are read, so whatever
            ' it sets on the object is what gets inserted. Moving it after those parameters would
            ' insert the values the object held beforehand.
            oUniteAdmGroupe.ModifyDateCreeUserProperties()
            OracleCommon.AddParamToCommand(oraCmd, "Creele", OracleDbType.TimeStamp, oUniteAdmGroupe.CreerLe)
            OracleCommon.AddParamToCommand(oraCmd, "CreePar", OracleDbType.Varchar2, oUniteAdmGroupe.CreerPar)
            OracleCommon.AddParamToCommand(oraCmd, "Modifiele", OracleDbType.TimeStamp, oUniteAdmGroupe.ModifieLe)
            OracleCommon.AddParamToCommand(oraCmd, "ModifiePar", OracleDbType.Varchar2, oUniteAdmGroupe.ModifiePar)
            ' DateTime.MinValue is the object's marker for "no inactive date" and is stored as
            ' NULL; any other date is stored as is. When reading, the mapper turns NULL back into
            ' the new object's default value.
            If oUniteAdmGroupe.InactiveDate = DateTime.MinValue Then
                OracleCommon.AddParamToCommand(oraCmd, "INACTIVEDATE", OracleDbType.TimeStamp, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(oraCmd, "INACTIVEDATE", OracleDbType.TimeStamp, oUniteAdmGroupe.InactiveDate)
            End If
            OracleCommon.AddParamToCommand(oraCmd, "detouvert", OracleDbType.Char, oUniteAdmGroupe.DetOuvert)

            ' Output bind for the generated key. It is added last because :IDRETURN is the last
            ' placeholder in the block. ODP.NET binds by position unless BindByName is set, so
            ' parameter order must follow placeholder order.
            Dim prmIDNewEnregistrement As New OracleParameter
            prmIDNewEnregistrement.OracleDbType = OracleDbType.Int64
            prmIDNewEnregistrement.ParameterName = "IDRETURN"
            prmIDNewEnregistrement.Direction = ParameterDirection.Output

            oraCmd.Parameters.Add(prmIDNewEnregistrement)
            oraCmd.ExecuteNonQuery()

            ' The output value is parsed through its text form into a Long. For a generated key of
            ' 42, IdUniteAdmGroupe becomes 42.
            oUniteAdmGroupe.IdUniteAdmGroupe = Long.Parse(prmIDNewEnregistrement.Value.ToString)
            oUniteAdmGroupe = Nothing

            If ShouldControlTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            ' On any failure, an owned transaction is rolled back before logging. The error is
            ' then rethrown as DALException, with the original as the inner exception.
            If ShouldControlTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'InsererUneUniteAdmGroupe'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "InsererUneUniteAdmGroupe") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then
                oraCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Mise à jour d'une unité administrative
    ''' </summary>
    Public Sub MettreAJourUneUniteAdmGroupe(ByVal oUniteAdmGroupe As UniteAdmGroupe) Implements IUniteAdmGroupeDAL.MettreAJourUneUniteAdmGroupe
        ' Updates the editable columns of the row whose IDGROUPEUNITEADM equals
        ' oUniteAdmGroupe.IdUniteAdmGroupe, with the same transaction ownership as the insert.
        ' CREELE and CREEPAR are not in the SET list, so the creation values stay as stored.
        Dim oraCmd As OracleCommand = Nothing
        Dim ShouldControlTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ShouldControlTransaction = True
            Session.BeginTransaction()
        End If

        Try
            oraCmd = New OracleCommand()
            oraCmd.CommandType = CommandType.Text
            oraCmd.Connection = Me.ConnexionOracle
            Session.BindToTransaction(oraCmd)

            oraCmd.CommandText =
                                "UPDATE SYGID_UNITEADMGROUPE " &
                                "SET IDCONVENTION = :idConvention, TITRE = :titre, DESCRIPTION = :description, " &
                                "MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar, INACTIVEDATE= :inactivedate, " &
                                "DETOUVERT = :detouvert " &
                                "WHERE IDGROUPEUNITEADM = :idGroupeUniteAdm "

            With oUniteAdmGroupe
                OracleCommon.AddParamToCommand(oraCmd, "idConvention", OracleDbType.Int64, .IdConvention)
                OracleCommon.AddParamToCommand(oraCmd, "titre", OracleDbType.Varchar2, .Titre)
                OracleCommon.AddParamToCommand(oraCmd, "description", OracleDbType.Varchar2, .Description)
                ' Called before ModifieLe and ModifiePar are read, so the values it sets on the
                ' object are the ones written.
                .ModifyDateModifUserProperties()
                OracleCommon.AddParamToCommand(oraCmd, "Modifiele", OracleDbType.TimeStamp, .ModifieLe)
                OracleCommon.AddParamToCommand(oraCmd, "ModifiePar", OracleDbType.Varchar2, .ModifiePar)
                If .InactiveDate = DateTime.MinValue Then
                    OracleCommon.AddParamToCommand(oraCmd, "INACTIVEDATE", OracleDbType.TimeStamp, DBNull.Value)
                Else
                    OracleCommon.AddParamToCommand(oraCmd, "INACTIVEDATE", OracleDbType.TimeStamp, .InactiveDate)
                End If
                OracleCommon.AddParamToCommand(oraCmd, "detouvert", OracleDbType.Char, .DetOuvert)
                ' The key parameter comes last to line up with :idGroupeUniteAdm, the last
                ' placeholder in the statement. The other parameters likewise follow the order of
                ' their placeholders.
                OracleCommon.AddParamToCommand(oraCmd, "idGroupeUniteAdm", OracleDbType.Int64, .IdUniteAdmGroupe)
            End With

            ' The affected row count is not read, so an id that matches no row completes without
            ' error.
            oraCmd.ExecuteNonQuery()
            If ShouldControlTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If ShouldControlTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourUneUniteAdmGroupe'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourUneUniteAdmGroupe") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then
                oraCmd.Dispose()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Récupère les propriétés dans la DB et les affecte dans l'objet
    ''' </summary>
    Public Function ObtenirUneUniteAdmGroupe(ByVal idUniteAdmGroupe As Long) As UniteAdmGroupe Implements IUniteAdmGroupeDAL.ObtenirUneUniteAdmGroupe
        ' Loads one group by key. The function either returns a filled object or throws; it does
        ' not return Nothing. A missing row raises RecordInexistantException, which is rethrown
        ' unchanged so callers can tell it apart from a database failure. A database failure is
        ' logged and wrapped in DALException.
        Dim oraCmd As New OracleCommand
        Dim required As OracleDataReader = Nothing
        Dim oUniteAdmGroupe As UniteAdmGroupe = Nothing

        oraCmd.CommandType = CommandType.Text
        oraCmd.Connection = Me.ConnexionOracle
        Session.BindToTransaction(oraCmd)
        oraCmd.CommandText =
           "SELECT IDGROUPEUNITEADM, IDCONVENTION, TITRE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, DETOUVERT FROM SYGID_UNITEADMGROUPE " &
           "WHERE IDGROUPEUNITEADM = :idGroupeUniteAdm"

        OracleCommon.AddParamToCommand(oraCmd, "idGroupeUniteAdm", OracleDbType.Int64, idUniteAdmGroupe)

        Try
            ' SingleRow lets the provider fetch just one row, and only the first row is read in
            ' any case.
            required = oraCmd.ExecuteReader(CommandBehavior.SingleRow)
            If required.Read Then
                oUniteAdmGroupe = CreateUniteAdmGroupeObjectFromDataReader(required)
            Else
                Throw New RecordInexistantException("There is no record to the data source that corresponds with ID #" & idUniteAdmGroupe & " in table UniteAdmGroupe.")
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du UniteAdmGroupe ID #" & idUniteAdmGroupe)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneUniteAdmGroupe") & ex.Message, ex)
        Finally
            ' The reader is closed before the command is disposed. Both steps sit in Finally, so
            ' they run on success, on not-found and on failure.
            If Not required Is Nothing AndAlso Not required.IsClosed Then required.Close() : required.Dispose()
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        Return oUniteAdmGroupe
    End Function


    ''' <summary>
    ''' Récupère les propriétés dans la DB et les affecte dans l'objet
    ''' </summary>
    Public Function ObtenirUneUniteAdmGroupeByTitre(ByVal titre As String, ByVal idConvention As Long) As UniteAdmGroupe Implements IUniteAdmGroupeDAL.ObtenirUneUniteAdmGroupeByTitre
        ' Looks up a group by exact TITRE within one convention, with the same not-found and error
        ' handling as ObtenirUneUniteAdmGroupe. When several rows share a title in that
        ' convention, only the first row returned is used.
        Dim oraCmd As New OracleCommand
        Dim required As OracleDataReader = Nothing
        Dim oUniteAdmGroupe As UniteAdmGroupe = Nothing

        oraCmd.CommandType = CommandType.Text
        oraCmd.Connection = Me.ConnexionOracle
        Session.BindToTransaction(oraCmd)
        oraCmd.CommandText =
           "SELECT IDGROUPEUNITEADM, IDCONVENTION, TITRE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, DETOUVERT FROM SYGID_UNITEADMGROUPE " &
           "WHERE TITRE = :titre AND IDCONVENTION = :idConvention "

        OracleCommon.AddParamToCommand(oraCmd, "titre", OracleDbType.Varchar2, titre)
        ' Added after titre to match the order of :titre and :idConvention in the WHERE clause.
        OracleCommon.AddParamToCommand(oraCmd, "IDConvention", OracleDbType.Int64, idConvention)

        Try
            required = oraCmd.ExecuteReader(CommandBehavior.SingleRow)
            If required.Read Then
                oUniteAdmGroupe = CreateUniteAdmGroupeObjectFromDataReader(required)
            Else
                Throw New RecordInexistantException("There is no record to the data source that corresponds with TITRE " & titre & " in table UniteAdmGroupe.")
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du UniteAdmGroupe TITRE " & titre)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneUniteAdmGroupeBy") & ex.Message, ex)
        Finally
            If Not required Is Nothing AndAlso Not required.IsClosed Then required.Close() : required.Dispose()
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        Return oUniteAdmGroupe
    End Function

    ''' <summary>
    ''' Récupère les propriétés dans la DB et les affecte dans l'objet
    ''' </summary>
    Public Function ObtenirUneUniteAdmGroupeByTitreMinuscule(ByVal titre As String, ByVal idConvention As Long) As UniteAdmGroupe Implements IUniteAdmGroupeDAL.ObtenirUneUniteAdmGroupeByTitreMinuscule
        ' Same lookup as ObtenirUneUniteAdmGroupeByTitre, but the comparison ignores case and
        ' accents. Both sides go through NLSSORT with the Oracle linguistic sort GENERIC_M_AI, so
        ' a search for "Ecole" matches a stored "école".
        Dim oraCmd As New OracleCommand
        Dim required As OracleDataReader = Nothing
        Dim oUniteAdmGroupe As UniteAdmGroupe = Nothing

        oraCmd.CommandType = CommandType.Text
        oraCmd.Connection = Me.ConnexionOracle
        Session.BindToTransaction(oraCmd)
        oraCmd.CommandText =
           "SELECT IDGROUPEUNITEADM, IDCONVENTION, TITRE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, DETOUVERT FROM SYGID_UNITEADMGROUPE " &
           "WHERE NLSSORT(lower(TITRE),'nls_sort = generic_m_ai') = NLSSORT(:titre,'nls_sort = generic_m_ai') AND IDCONVENTION = :idConvention "

        OracleCommon.AddParamToCommand(oraCmd, "titre", OracleDbType.Varchar2, titre)
        OracleCommon.AddParamToCommand(oraCmd, "IDConvention", OracleDbType.Int64, idConvention)

        Try
            required = oraCmd.ExecuteReader(CommandBehavior.SingleRow)
            If required.Read Then
                oUniteAdmGroupe = CreateUniteAdmGroupeObjectFromDataReader(required)
            Else
                Throw New RecordInexistantException("There is no record to the data source that corresponds with TITRE " & titre & " in table UniteAdmGroupe.")
            End If
        Catch ex As RecordInexistantException
            Throw
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du UniteAdmGroupe TITRE " & titre)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneUniteAdmGroupeBy") & ex.Message, ex)
        Finally
            If Not required Is Nothing AndAlso Not required.IsClosed Then required.Close() : required.Dispose()
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        Return oUniteAdmGroupe
    End Function


    ''' <summary>
    ''' Returns every group of one convention in the order the database yields them, since there is
    ''' no ORDER BY. A convention with no groups gives an empty list rather than an error.
    ''' </summary>
    Public Function ObtenirUneUniteAdmGroupeList(ByVal idConvention As Long) As UniteAdmGroupeList Implements IUniteAdmGroupeDAL.ObtenirUneUniteAdmGroupeList
        Dim oUniteAdmGroupeList As New UniteAdmGroupeList
        Dim oraCmd As New OracleCommand
        Dim required As OracleDataReader = Nothing
        oraCmd.CommandType = CommandType.Text
        oraCmd.Connection = Me.ConnexionOracle
        Session.BindToTransaction(oraCmd)
        oraCmd.CommandText = "SELECT IDGROUPEUNITEADM, IDCONVENTION, TITRE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, DETOUVERT FROM SYGID_UNITEADMGROUPE " & _
        "WHERE IDCONVENTION = :idConvention"

        OracleCommon.AddParamToCommand(oraCmd, "idConvention", OracleDbType.Int64, idConvention)

        Try
            required = oraCmd.ExecuteReader()
            While required.Read
                oUniteAdmGroupeList.Add(CreateUniteAdmGroupeObjectFromDataReader(required))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du premier UniteAdmGroupe ID")
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneUniteAdmGroupeList") & ex.Message, ex)
        Finally
            If Not required Is Nothing AndAlso Not required.IsClosed Then required.Close() : required.Dispose()
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        Return oUniteAdmGroupeList
    End Function

    ''' <summary>
    ''' Builds a filtered SELECT from SQLFETCHUNITEADMGROUPE. typeSearch picks the column for a LIKE
    ''' match on the lowered column, and idConvention 0 means no convention filter. For example,
    ''' ("Titre", "Abc", 5) runs WHERE lower(Titre) like 'abc%' AND IDCONVENTION = 5, while ("",
    ''' "x", 0) returns every group.
    ''' </summary>
    Public Function ObtenirUneUniteAdmGroupeListBy(ByVal typeSearch As String, ByVal textSearch As String, ByVal idConvention As Long) As UniteAdmGroupeList Implements IUniteAdmGroupeDAL.ObtenirUneUniteAdmGroupeListBy
        Dim oUniteAdmGroupeList As New UniteAdmGroupeList
        Dim oraCmd As New OracleCommand
        Dim required As OracleDataReader = Nothing

        oraCmd.CommandType = CommandType.Text
        oraCmd.Connection = Me.ConnexionOracle
        Session.BindToTransaction(oraCmd)
        oraCmd.CommandText = SQLFETCHUNITEADMGROUPE
        ' Only the exact strings "Titre" and "Description" add a text filter. Any other value,
        ' including Nothing, is reset to "" so the later checks treat it as "no text filter", and
        ' textSearch is then ignored.
        If typeSearch = "Titre" Then
            oraCmd.CommandText &= " WHERE lower(Titre) like :textSearch "
        ElseIf typeSearch = "Description" Then
            oraCmd.CommandText &= " WHERE lower(Description) like :textSearch "
        Else
            typeSearch = ""
        End If

        ' When a filter column was chosen, textSearch must not be Nothing, because its Length is
        ' read.
        If typeSearch <> "" Then
            ' A trailing % is added when missing, so the search becomes a prefix match. For
            ' example, "Abc" becomes "abc%", and an empty text "%". Any % or _ inside the text
            ' still works as a LIKE wildcard.
            If textSearch.Length = 0 OrElse textSearch(textSearch.Length - 1) <> "%" Then
                OracleCommon.AddParamToCommand(oraCmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower & "%")
            Else
                OracleCommon.AddParamToCommand(oraCmd, "textSearch", OracleDbType.Varchar2, textSearch.ToLower)
            End If
        End If

        ' Whether WHERE or AND is appended depends on a text filter having been added already, so
        ' this block must stay after the text filter block.
        If idConvention <> 0 Then
            If typeSearch = "" Then
                oraCmd.CommandText &= " WHERE IDCONVENTION = :IdConvention"
            Else
                oraCmd.CommandText &= " AND IDCONVENTION = :IdConvention"
            End If
            OracleCommon.AddParamToCommand(oraCmd, "IdConvention", OracleDbType.Int64, idConvention)
        End If

        Try
            required = oraCmd.ExecuteReader()
            While required.Read
                oUniteAdmGroupeList.Add(CreateUniteAdmGroupeObjectFromDataReader(required))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du premier Groupe d'unité administrative ID ID")
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirUneUniteAdmGroupeListBy") & ex.Message, ex)
        Finally
            If Not required Is Nothing AndAlso Not required.IsClosed Then required.Close() : required.Dispose()
            If Not oraCmd Is Nothing Then oraCmd.Dispose()
        End Try

        Return oUniteAdmGroupeList
    End Function

    ''' <summary>
    ''' Supprime un seul unite admunitgroupe
    ''' </summary>
    ''' <param name="idUniteAdmGroupe">ID de l'unite admunitgroupe à supprimer</param>
    Public Sub SupprimerUneUniteAdmGroupe(ByVal idUniteAdmGroupe As Long) Implements IUniteAdmGroupeDAL.SupprimerUneUniteAdmGroupe
        ' Deletes one group by key, with the same transaction ownership as the insert. An id that
        ' matches no row completes without error, since the row count is not read.
        Dim oraCmd As OracleCommand = Nothing
        Dim ShouldControlTransaction As Boolean

        If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
            ShouldControlTransaction = True
            Session.BeginTransaction()
        End If

        Try
            oraCmd = New OracleCommand()
            oraCmd.CommandType = CommandType.Text
            oraCmd.Connection = Me.ConnexionOracle
            Session.BindToTransaction(oraCmd)

            ' The statement touches only SYGID_UNITEADMGROUPE; any effect on the link tables is up
            ' to the database.
            oraCmd.CommandText = "DELETE SYGID_UNITEADMGROUPE WHERE IDGROUPEUNITEADM = :idUniteAdmGroupe"
            OracleCommon.AddParamToCommand(oraCmd, "idUniteAdmGroupe", OracleDbType.Int64, idUniteAdmGroupe)

            oraCmd.ExecuteNonQuery()

            If ShouldControlTransaction Then
                Session.CommitTransaction()
            End If
        Catch ex As Exception
            If ShouldControlTransaction Then Session.RollbackTransaction()
            m_logger.Error("Erreur à l'exécution de la fonction 'SupprimerUneUniteAdmGroupe'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SupprimerUneUniteAdmGroupe") & ex.Message, ex)
        Finally
            If Not oraCmd Is Nothing Then
                oraCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps the reader's current row to a new UniteAdmGroupe by ordinal, so it relies on the
    ''' ten-column order of every SELECT in this class. The reader must already be positioned on a
    ''' row. Text columns pass through BaseDAL.EncodeString, and a NULL column leaves the property
    ''' at the new object's default.
    ''' </summary>
    Private Function CreateUniteAdmGroupeObjectFromDataReader(ByRef objReader As OracleDataReader) As UniteAdmGroupe
        Dim nouvelleEntite As New UniteAdmGroupe
        'IDGROUPEUNITEADM, IDCONVENTION, TITRE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, DETOUVERT
        With objReader
            ' The two id columns are read without a NULL check, so every row must have them
            ' filled.
            nouvelleEntite.IdUniteAdmGroupe = .GetInt64(0)
            nouvelleEntite.IdConvention = .GetInt64(1)
            If Not .IsDBNull(2) Then nouvelleEntite.Titre = BaseDAL.EncodeString(.GetString(2))
            If Not .IsDBNull(3) Then nouvelleEntite.Description = BaseDAL.EncodeString(.GetString(3))
            If Not .IsDBNull(4) Then nouvelleEntite.CreerLe = .GetDateTime(4)
            If Not .IsDBNull(5) Then nouvelleEntite.CreerPar = BaseDAL.EncodeString(.GetString(5))
            If Not .IsDBNull(6) Then nouvelleEntite.ModifieLe = .GetDateTime(6)
            If Not .IsDBNull(7) Then nouvelleEntite.ModifiePar = BaseDAL.EncodeString(.GetString(7))
            If Not .IsDBNull(8) Then nouvelleEntite.InactiveDate = .GetDateTime(8)
            If Not .IsDBNull(9) Then nouvelleEntite.DetOuvert = BaseDAL.EncodeString(.GetString(9))
        End With

        Return nouvelleEntite
    End Function


    'This function retournes a list of UAGROUPE
    Protected Function SelectAndRun(ByVal where As String, ByVal parameters() As IDataParameter) As UniteAdmGroupeList

        ' Runs the shared ten-column SELECT with the caller's condition appended after "where" and
        ' the caller's parameters attached, then maps every row into the list. The where text must
        ' be a complete condition whose placeholders match the given parameters. Read errors are
        ' logged and wrapped in DALException.
        Dim command As IDbCommand
        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "SelectAndRun")
        Session.BindToTransaction(command)
        command.CommandText =
           "SELECT IDGROUPEUNITEADM, IDCONVENTION, TITRE, DESCRIPTION, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, INACTIVEDATE, DETOUVERT FROM SYGID_UNITEADMGROUPE where " & where

        For Each parameter As IDataParameter In parameters
            ' Parameters are added in array order, which must follow the order of the placeholders
            ' in where when binding is positional.
            command.Parameters.Add(parameter)
        Next

        Dim list As New UniteAdmGroupeList

        Dim reader As IDataReader = Nothing
        Try
            reader = command.ExecuteReader()
            While reader.Read
                ' The mapper takes an OracleDataReader, so this cast needs the session connection
                ' to produce Oracle readers.
                list.Add(CreateUniteAdmGroupeObjectFromDataReader(CType(reader, OracleDataReader)))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à la lecture du premier UniteAdmGroupe ID")
            Throw New DALException(String.Format(ERRORMESSAGE, "SelectAndRun") & ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close() : reader.Dispose()
            If Not command Is Nothing Then command.Dispose()
        End Try

        Return list

    End Function
    ''' <summary>
    ''' Built once per instance from m_groupeRegleTable. The parameters must be added as :idgroupe,
    ''' then :idregle.
    ''' </summary>
    Private m_InsertGroupesRegle As String =
           "INSERT INTO   " _
           & m_groupeRegleTable _
           & " (IDGROUPEUNITEADM, IDREGLE) " _
           & "VALUES (:idgroupe, :idregle) "
    ''' <summary>
    ''' Removes every group link of one rule.
    ''' </summary>
    Private m_deleteGroupesRegle As String =
          "delete from " _
          & m_groupeRegleTable _
          & " where idregle = :idregle "

    ''' <summary>
    ''' Returns the groups linked to rule idRegle through a subquery on the rule link table, reusing
    ''' SelectAndRun. The parameter carries only a name and a value, so ODP.NET infers its type from
    ''' the Long. A rule with no links yields an empty list.
    ''' </summary>
    Public Function ObtenirListeAdmGroupeSelon(ByVal idRegle As Long) As UniteAdmGroupeList Implements IUniteAdmGroupeDAL.ObtenirListeAdmGroupeSelon
        Dim where As String =
            " IDGROUPEUNITEADM IN (SELECT IDGROUPEUNITEADM FROM " _
            & m_groupeRegleTable _
            & " where idregle = :idregle ) "
        Dim param As New OracleParameter
        param.ParameterName = "idregle"
        param.Value = idRegle
        Return SelectAndRun(where, {param})
    End Function

    ''' <summary>
    ''' Replaces the set of groups linked to rule idRegle: deletes every existing link, then inserts
    ''' one row per group in listeGroupeAssocie. An empty list just clears the links, and a group
    ''' listed twice is inserted twice. No transaction is begun and nothing is caught here, so the
    ''' session's transaction state at call time decides whether the delete and the inserts commit
    ''' together.
    ''' </summary>
    Public Sub MettreAdmGroupeListePour(ByVal idRegle As Long, ByVal listeGroupeAssocie As UniteAdmGroupeList) Implements IUniteAdmGroupeDAL.MettreAdmGroupeListePour
        Dim command As IDbCommand
        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "MettreAdmGroupeListePour")
        Try
        Session.BindToTransaction(command)
        command.CommandText = m_deleteGroupesRegle
        Dim param As IDataParameter = command.CreateParameter
        param.Value = idRegle
        param.ParameterName = "idregle"
        command.Parameters.Add(param)

        ' Run through MyTableConfiguration.Handler with a message naming the statement; the
        ' returned row count is not used.
        MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery,
                 "Unable to execute " & m_deleteGroupesRegle)

        For Each unAdmGroupe As UniteAdmGroupe In listeGroupeAssocie
            ' Each insert gets a fresh command, and the previous one is disposed first. The
            ' Finally disposes whichever command is current when the method leaves, whether it
            ' succeeds or fails.
            command.Dispose()
            command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "MettreAdmGroupeListePour")
            Session.BindToTransaction(command)
            command.CommandText = m_InsertGroupesRegle


            param = command.CreateParameter
            param.ParameterName = "idgroupe"
            param.Value = unAdmGroupe.IdUniteAdmGroupe
            command.Parameters.Add(param)

            param = command.CreateParameter
            param.ParameterName = "idregle"
            param.Value = idRegle
            command.Parameters.Add(param)
            MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery,
                     "Unable to execute " & m_InsertGroupesRegle)
        Next
        Finally
        If command IsNot Nothing Then
            command.Dispose()
        End If
        End Try
    End Sub

    ''' <summary>
    ''' Unit link table name. The trailing space only separates it from the column list that
    ''' follows. It is declared before the two statements that concatenate it, for the same
    ''' initializer-order reason as m_groupeRegleTable.
    ''' </summary>
    Private m_uniteAdmAUniteAdmGroupe As String = "SYGID_UniteAdmAUniteAdmGroupe "
    Private m_insertuniteAdmAUniteAdmGroupe As String =
           "INSERT INTO " _
           & m_uniteAdmAUniteAdmGroupe _
           & " (IDUNITEADMINISTRATIVE, IDGROUPEUNITEADM) values (:idadmunit,:idgroupe) "
    Private m_deleteuniteAdmAUniteAdmGroupe As String =
          " DELETE FROM " _
          & m_uniteAdmAUniteAdmGroupe _
          & " WHERE IDGROUPEUNITEADM = :idgroupe "

    ''' <summary>
    ''' Replaces the set of administrative units linked to group idGroupe: deletes all of its unit
    ''' links, then inserts one link per id in idadmunits. It renews the command per insert and
    ''' depends on the session's transaction for atomicity, as MettreAdmGroupeListePour does. An
    ''' empty list clears the group's units.
    ''' </summary>
    Public Sub MettreAdmGroupeAAdmUnit(ByVal idGroupe As Long,
                                       ByVal idadmunits As List(Of Long)) Implements IUniteAdmGroupeDAL.MettreAdmGroupeAAdmUnit
        Dim command As IDbCommand = Nothing
        Dim param As IDataParameter = Nothing
        Try
        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "SelectAndRun")
        command.CommandText = m_deleteuniteAdmAUniteAdmGroupe
        Session.BindToTransaction(command)

        param = command.CreateParameter
        param.ParameterName = "idgroupe"
        param.Value = idGroupe
        command.Parameters.Add(param)

        MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery,
                 "Unable to execute " & m_deleteuniteAdmAUniteAdmGroupe)

        For Each idadmunit As Long In idadmunits
            command.Dispose()
            command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "MettreAdmGroupeAAdmUnit")
            command.CommandText = m_insertuniteAdmAUniteAdmGroupe
            Session.BindToTransaction(command)

            ' Added as :idadmunit, then :idgroupe, to follow the placeholder order of the insert
            ' statement.
            param = command.CreateParameter
            param.ParameterName = "idadmunit"
            param.Value = idadmunit
            command.Parameters.Add(param)

            param = command.CreateParameter
            param.ParameterName = "idgroupe"
            param.Value = idGroupe
            command.Parameters.Add(param)
            MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery,
                     "Unable to execute " & m_insertuniteAdmAUniteAdmGroupe)
        Next
        Finally
        If command IsNot Nothing Then
            command.Dispose()
        End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the ids of the units linked to group idGroupe, in no set order; a group with no
    ''' links gives an empty list. The table name differs in case from m_uniteAdmAUniteAdmGroupe,
    ''' but unquoted Oracle identifiers are case-insensitive, so both name the same table.
    ''' </summary>
    Public Function GetAdmUnitListByIdGroupe(ByVal idGroupe As Long) As List(Of Long) Implements IUniteAdmGroupeDAL.GetAdmUnitListByIdGroupe
        Dim command As IDbCommand
        Dim param As IDataParameter = Nothing
        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "GetAdmUnitListByIdGroupe")
        command.CommandText = "SELECT IdUniteAdministrative FROM SYGID_UNITEADMAUNITEADMGROUPE WHERE IDGROUPEUNITEADM = :idgroupe"
        Session.BindToTransaction(command)

        param = command.CreateParameter
        param.ParameterName = "idgroupe"
        param.Value = idGroupe
        command.Parameters.Add(param)

        Dim listIdAdmUnit As New List(Of Long)
        Dim reader As IDataReader = Nothing
        Try
            reader = command.ExecuteReader()
            While reader.Read
                listIdAdmUnit.Add(reader.GetInt64(0))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAdmUnitListByIdGroupe'", ex)
            ' Errors here are wrapped by MyTableConfiguration.GetDALException rather than through
            ' the ERRORMESSAGE pattern, after being logged with the exception.
            Throw MyTableConfiguration.GetDALException(" GetAdmUnitListByIdGroupe ", ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close() : reader.Dispose()
            If Not command Is Nothing Then command.Dispose()
        End Try

        Return listIdAdmUnit
    End Function


    ''' <summary>
    ''' Returns the ids of units in convention idConvention that are not yet linked to group
    ''' idGroupe, which are the candidates MettreAdmGroupeAAdmUnit could add. For example, if the
    ''' convention holds units 1, 2 and 3 and the group already links unit 2, the result is 1 and 3.
    ''' </summary>
    Public Function GetAdmUnitAvailableByIdGroupe(ByVal idGroupe As Long, ByVal idConvention As Long) As List(Of Long) Implements IUniteAdmGroupeDAL.GetAdmUnitAvailableByIdGroupe
        Dim command As IDbCommand
        Dim param As IDataParameter = Nothing
        command = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "GetAdmUnitAvailableByIdGroupe")
        command.CommandText = "SELECT IDUniteAdministrative FROM SYGID_UniteAdministrative WHERE IdConvention = :IdConvention And " &
                              "IDUniteAdministrative NOT IN (SELECT IdUniteAdministrative FROM SYGID_UNITEADMAUNITEADMGROUPE WHERE IDGROUPEUNITEADM = :idgroupe )"
        Session.BindToTransaction(command)

        ' idconvention is added before idgroupe because :IdConvention comes before :idgroupe in
        ' the SQL.
        param = command.CreateParameter
        param.ParameterName = "idconvention"
        param.Value = idConvention
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "idgroupe"
        param.Value = idGroupe
        command.Parameters.Add(param)

        Dim listIdAdmUnit As New List(Of Long)
        Dim reader As IDataReader = Nothing
        Try
            reader = command.ExecuteReader()
            While reader.Read
                listIdAdmUnit.Add(reader.GetInt64(0))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAdmUnitAvailableByIdGroupe'", ex)
            Throw MyTableConfiguration.GetDALException(" GetAdmUnitAvailableByIdGroupe ", ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close() : reader.Dispose()
            If Not command Is Nothing Then command.Dispose()
        End Try

        Return listIdAdmUnit
    End Function

End Class
