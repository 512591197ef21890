' Reads containers from SQL Server for the declassification and destruction workflows, and updates
' a container's state. The three query methods start from the same shared SELECT, append their own
' WHERE clause, run it on the session's connection and transaction, and map each row through
' CreateContenantFromDataReader. That mapper also looks up the depot code, the object data and the
' administrative unit code. The two id-list queries first read the convention's inactive retention
' periods and keep only the destruction-type ones. One then returns the given containers whose
' disposition is among those periods, and the other returns those whose disposition is not.
' Database errors are logged and rethrown as DALException carrying the command name and the
' original message.
Imports System
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class MssqlDeclassementContenantDAL
    Inherits MssqlObjetDAL
    Implements IDeclassementContenantDAL

#Region "VARIABLES MEMBRE"
    ''' <summary>
    ''' {0} receives the command name, and each caller appends the caught exception's message after
    ''' the formatted text.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' Column order is a contract: CreateContenantFromDataReader reads ordinals 0 to 19 in this
    ''' exact order, so a column added or moved here must be matched there. The text ends with a
    ''' space and has no WHERE, because each caller appends one. The inner joins drop containers
    ''' whose OBJET row or administrative unit row is missing.
    ''' </summary>
    Private Const SQLFETCHCONTENANT As String = "SELECT SYGID_CONTENANT.IDCONTENANT, OBJET.IDCONVENTION, SYGID_CONTENANT.NOCONTENANT, SYGID_CONTENANT.IDTYPEDECONTENANT, SYGID_CONTENANT.TYPECONTENU, OBJET.DESCRIPTION, SYGID_CONTENANT.ETAT, " & _
                                                "SYGID_CONTENANT.DISPOSITION, SYGID_CONTENANT.DISPOSITIONPREVUE, SYGID_CONTENANT.DATETRANSFERT, SYGID_CONTENANT.DATEREELLE, SYGID_CONTENANT.DATEEXTREMES, SYGID_CONTENANT.IDEXPEDITEUR, SYGID_CONTENANT.CONFIDENTIEL, " & _
                                                "SYGID_CONTENANT.CONSERVERHISTORIQUE, SYGID_CONTENANT.IDSERIEDECONTENANTS, OBJET.IDUNITEADMINISTRATIVE, SYGID_CONTENANT.IDLOCALISATIONETENDUE, SYGID_CONTENANT.STATUT, SYGID_CONTENANT.IDDEPOT " & _
                                                "FROM  SYGID_CONTENANT INNER JOIN OBJET ON SYGID_CONTENANT.IDCONTENANT = OBJET.ID INNER JOIN SYGID_UNITEADMINISTRATIVE ON OBJET.IDUNITEADMINISTRATIVE = SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE "

    ''' <summary>
    ''' Shared by every instance of this class.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

#Region "DECL DE FONCTION"
    ''' <summary>
    ''' DirectCast throws InvalidCastException if the session holds a connection that is not a
    ''' SqlConnection.
    ''' </summary>
    Private ReadOnly Property ConnectionMSSQL() As SqlConnection
        Get
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property
#End Region

#Region "METHODES"

    ''' <summary>
    ''' Charge la liste des identifiants de contenants à détruire.
    ''' </summary>
    ''' <param name="alIdContenant">Liste des identifiants de contenants</param>
    ''' <returns>la liste des identifiants et la date de destruction du contenant dans un SortableBindingList(Of Contenant)</returns>
    Public Function ObtenirIdContenantADetruire(ByVal alIdContenant As ArrayList, ByVal idConvention As Int64) As SortableBindingList(Of Contenant) Implements IDeclassementContenantDAL.ObtenirIdContenantADetruire
        Dim laList As New SortableBindingList(Of Contenant)
        Dim dtr As SqlDataReader = Nothing
        Dim cmdGetInfo As New SqlCommand
        cmdGetInfo.CommandType = CommandType.Text
        cmdGetInfo.Connection = Me.ConnectionMSSQL
        ' The command is bound to the session's transaction before it runs, so the read takes part
        ' in whatever transaction the session holds.
        Me.Session.BindToTransaction(cmdGetInfo)
        'recuperation de la liste des delais inactifs
        cmdGetInfo.CommandText = SQLFETCHCONTENANT
        ' Inactive retention periods of the convention; only the destruction-type ones are used
        ' below.
        Dim lstDelaisMarque As SortableBindingList(Of DelaisConservation) = DelaisConservationList.GetDelaisConservationInactifList(Me.Session, idConvention)
        ' Builds a comma list of ids, e.g. destruction periods 4 and 9 give "4,9," and then "4,9"
        ' after TrimEnd. A list with no destruction-type entry leaves the string empty.
        Dim idDelaisMarque As String = ""
        If lstDelaisMarque.Count > 0 Then
            For Each delais As DelaisConservation In lstDelaisMarque
                If delais.TypeDelais = DelaisType.Destruction Then
                    idDelaisMarque = idDelaisMarque & delais.Id.ToString & ","
                End If
            Next
            idDelaisMarque = idDelaisMarque.TrimEnd(",")
        End If

        If idDelaisMarque = "" Then
            ' With no destruction period nothing may be destroyed, so 1 = 0 returns no rows while
            ' keeping the following "AND ..." clause valid SQL.
            cmdGetInfo.CommandText &= " WHERE 1 = 0 "
        Else
            cmdGetInfo.CommandText &= " WHERE SYGID_CONTENANT.DISPOSITION in (" & idDelaisMarque & ") "
        End If
        ' For ids {12, 15} this yields "AND SYGID_CONTENANT.IDCONTENANT IN (12,15)". Each element
        ' is converted to Integer by the loop, so a non-numeric or out-of-range element throws
        ' here, before the Try. An empty list gives "IN ()", which SQL Server rejects, and that
        ' surfaces as a DALException.
        Dim checkClause As String = "AND SYGID_CONTENANT.IDCONTENANT IN ("
        For Each idContenant As Integer In alIdContenant
            checkClause &= idContenant & ","
        Next

        cmdGetInfo.CommandText &= checkClause.TrimEnd(",") & ")"

        Try

            ' Rows are read one by one, and each is turned into a full Contenant, which includes
            ' the lookups done by the mapper.
            dtr = cmdGetInfo.ExecuteReader
            While dtr.Read()
                laList.Add(CreateContenantFromDataReader(dtr))
            End While

        Catch ex As Exception

            m_logger.Error("Erreur à la lecture du Document Physique ID ")
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirIdContenantADetruire") & ex.Message, ex)

        Finally

            ' Runs on success and on failure, so the command is disposed and an open reader is
            ' closed before returning or rethrowing.
            If Not (cmdGetInfo Is Nothing) Then cmdGetInfo.Dispose()
            If (Not dtr Is Nothing) AndAlso Not dtr.IsClosed Then dtr.Close()

        End Try

        ' Empty when no destruction period exists or no given container matches.
        Return laList

    End Function

    ''' <summary>
    ''' Charge la liste des identifiants de contenants à declasser.
    ''' </summary>
    ''' <param name="alIdContenant">Liste des identifiants de contenants</param>
    ''' <returns>la liste des identifiants et la date de destruction de contenant dans un SortableBindingList(Of Contenant)</returns>
    Public Function ObtenirIdContenantADeclasser(ByVal alIdContenant As ArrayList, ByVal idConvention As Int64) As SortableBindingList(Of Contenant) Implements IDeclassementContenantDAL.ObtenirIdContenantADeclasser
        Dim laList As New SortableBindingList(Of Contenant)
        Dim dtr As SqlDataReader = Nothing
        Dim cmdGetInfo As New SqlCommand
        cmdGetInfo.CommandType = CommandType.Text
        cmdGetInfo.Connection = Me.ConnectionMSSQL
        ' Same transaction binding as the destruction query, so both see the same data.
        Me.Session.BindToTransaction(cmdGetInfo)
        'recuperation de la liste des delais inactifs
        cmdGetInfo.CommandText = SQLFETCHCONTENANT
        ' Same destruction-period list as ObtenirIdContenantADetruire, so the two methods split
        ' the given containers between them.
        Dim lstDelaisMarque As SortableBindingList(Of DelaisConservation) = DelaisConservationList.GetDelaisConservationInactifList(Me.Session, idConvention)
        Dim idDelaisMarque As String = ""
        If lstDelaisMarque.Count > 0 Then
            For Each delais As DelaisConservation In lstDelaisMarque
                If delais.TypeDelais = DelaisType.Destruction Then
                    idDelaisMarque = idDelaisMarque & delais.Id.ToString & ","
                End If
            Next
            idDelaisMarque = idDelaisMarque.TrimEnd(",")
        End If
        If idDelaisMarque = "" Then
            ' The opposite of the destruction query: with no destruction period every given
            ' container can be declassified, so 1 = 1 keeps them all.
            cmdGetInfo.CommandText &= " WHERE 1 = 1 "
        Else
            ' Under SQL NOT IN semantics a container whose DISPOSITION is NULL is excluded here,
            ' although the 1 = 1 branch would have returned it.
            cmdGetInfo.CommandText &= " WHERE SYGID_CONTENANT.DISPOSITION not in (" & idDelaisMarque & ") "
        End If
        ' Built exactly as in the destruction query; the same empty-list and conversion rules
        ' apply.
        Dim checkClause As String = "AND SYGID_CONTENANT.IDCONTENANT IN ("
        For Each idContenant As Integer In alIdContenant
            checkClause &= idContenant & ","
        Next

        cmdGetInfo.CommandText &= checkClause.TrimEnd(",") & ")"

        Try

            dtr = cmdGetInfo.ExecuteReader
            While dtr.Read()
                laList.Add(CreateContenantFromDataReader(dtr))
            End While

        Catch ex As Exception

            m_logger.Error("Erreur à la lecture du Contenant ID ")
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirIdContenantADeclasser") & ex.Message, ex)

        Finally

            If Not (cmdGetInfo Is Nothing) Then cmdGetInfo.Dispose()
            If (Not dtr Is Nothing) AndAlso Not dtr.IsClosed Then dtr.Close()

        End Try

        ' May be empty; the caller gets only the rows that passed both filters.
        Return laList

    End Function

    Public Function ObtenirContenantListselonRequete(ByVal mesValeurs As DeclassementContenantRecherche) As SortableBindingList(Of Contenant) Implements IDeclassementContenantDAL.ObtenirContenantListselonRequete
        Dim maDal As IContenantDAL = Contenant.GetDAL(DALFactory.GetInstance.OpenSession)
        Dim sqlrequete As String = String.Empty
        Dim laList As New SortableBindingList(Of Contenant)
        Dim cmdGetInfo As New SqlCommand
        Dim dtr As SqlDataReader = Nothing
        Dim monUniteAdmin As String = CStr(mesValeurs.UniteAdmin)
        Dim maConvention As String = CStr(mesValeurs.Convention)

        cmdGetInfo.CommandType = CommandType.Text
        cmdGetInfo.Connection = Me.ConnectionMSSQL
        Me.Session.BindToTransaction(cmdGetInfo)

        cmdGetInfo.CommandText = SQLFETCHCONTENANT
        ' Deleted objects (SUPPRIME = 'O') are always excluded. The opening parenthesis is closed
        ' at the end, and every later criterion is ANDed inside it.
        cmdGetInfo.CommandText &= " WHERE OBJET.SUPPRIME <> 'O' AND ("
        ' A nonzero unit restricts the search to that unit, while zero widens it to every unit of
        ' the convention through the subquery.
        If mesValeurs.UniteAdmin <> 0 Then
            cmdGetInfo.CommandText &= " OBJET.IDUNITEADMINISTRATIVE = @monUnitAdmin "
            MssqlCommun.AddParamToCommand(cmdGetInfo, "monUnitAdmin", SqlDbType.BigInt, mesValeurs.UniteAdmin)
        Else
            cmdGetInfo.CommandText &= " SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE IN ( SELECT SYGID_UNITEADMINISTRATIVE.IDUNITEADMINISTRATIVE FROM SYGID_UNITEADMINISTRATIVE WHERE SYGID_UNITEADMINISTRATIVE.IDCONVENTION = @maConvention )"
            MssqlCommun.AddParamToCommand(cmdGetInfo, "maConvention", SqlDbType.BigInt, mesValeurs.Convention)
        End If
        ' BETWEEN includes both bounds, so a DateFin at midnight drops containers planned later
        ' that same day.
        cmdGetInfo.CommandText &= " AND SYGID_CONTENANT.DISPOSITIONPREVUE BETWEEN CONVERT(datetime, @maDateDebut, 111) "
        MssqlCommun.AddParamToCommand(cmdGetInfo, "maDateDebut", SqlDbType.DateTime, mesValeurs.DateDebut)
        cmdGetInfo.CommandText &= " AND CONVERT(datetime, @maDateFin, 111) "
        MssqlCommun.AddParamToCommand(cmdGetInfo, "maDateFin", SqlDbType.DateTime, mesValeurs.DateFin)
        cmdGetInfo.CommandText &= " AND SYGID_CONTENANT.STATUT = @monStatut"
        ' Only containers with status EN_ENTREPOT (0) are returned.
        MssqlCommun.AddParamToCommand(cmdGetInfo, "monStatut", SqlDbType.BigInt, Contenant.STATUT.EN_ENTREPOT)
        'Pour ne pas mélanger les contenants rattachés et réservés
        cmdGetInfo.CommandText &= " AND SYGID_CONTENANT.ETAT = @monEtat"
        MssqlCommun.AddParamToCommand(cmdGetInfo, "monEtat", SqlDbType.Char, CStr(Contenant.ETAT.ACTIF))
        ' Zero means any disposition; otherwise only containers with that exact disposition id are
        ' returned.
        If mesValeurs.Disposition <> 0 Then
            cmdGetInfo.CommandText &= " AND SYGID_CONTENANT.DISPOSITION = @Disposition"
            MssqlCommun.AddParamToCommand(cmdGetInfo, "Disposition", SqlDbType.BigInt, mesValeurs.Disposition)
        End If
        ' Closes the parenthesis opened after the SUPPRIME test.
        cmdGetInfo.CommandText &= " ) "

        Try
            dtr = cmdGetInfo.ExecuteReader
            While dtr.Read()
                laList.Add(CreateContenantFromDataReader(dtr))
            End While

        Catch ex As Exception
            ' The exception is passed to the logger here, and the wrapped DALException keeps it as
            ' inner exception.
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirDossierPhysiqueList'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirDossierPhysiqueList") & ex.Message, ex)
        Finally
            If (Not cmdGetInfo Is Nothing) Then
                cmdGetInfo.Dispose()
            End If
            If dtr IsNot Nothing AndAlso Not dtr.IsClosed Then dtr.Close()
        End Try
        Return laList

    End Function

    ''' <summary>
    ''' Null columns are skipped, so the matching properties keep the defaults of a new Contenant.
    ''' The text columns TYPECONTENU, ETAT and STATUT must convert with CInt, and CONFIDENTIEL and
    ''' CONSERVERHISTORIQUE with CBool. Otherwise an InvalidCastException reaches the caller's Catch
    ''' and becomes a DALException.
    ''' </summary>
    Private Function CreateContenantFromDataReader(ByRef objReader As System.Data.SqlClient.SqlDataReader) As Contenant


        Dim objContenant As New Contenant
        Dim objLocalisationEtendueProvider As LocalisationEtendueContexte
        Dim laLocalisationEtendue As LocalisationEtendue

        With objReader
            If Not .IsDBNull(0) Then objContenant.IdContenant = objReader.GetInt64(0)
            If Not .IsDBNull(1) Then objContenant.IdConvention = objReader.GetInt64(1)
            If Not .IsDBNull(2) Then objContenant.NoContenant = BaseDAL.EncodeString(objReader.GetString(2))
            If Not .IsDBNull(3) Then objContenant.IdTypeDeContenant = objReader.GetInt64(3)
            If Not .IsDBNull(4) Then objContenant.TypeContenuCourant = CInt(BaseDAL.EncodeString(objReader.GetString(4)))
            If Not .IsDBNull(5) Then objContenant.description = BaseDAL.EncodeString(objReader.GetString(5))
            ' ETAT is stored as numeric text, which is why searches compare it with CStr of an
            ' Contenant.ETAT value rather than with a number.
            If Not .IsDBNull(6) Then objContenant.EtatCourant = CInt(BaseDAL.EncodeString(objReader.GetString(6)))
            If Not .IsDBNull(7) Then objContenant.DispositionCourant = objReader.GetInt64(7)
            If Not .IsDBNull(8) Then objContenant.DispositionPrevu = objReader.GetDateTime(8)
            If Not .IsDBNull(9) Then objContenant.DateTransfert = objReader.GetDateTime(9)
            If Not .IsDBNull(10) Then objContenant.DateReelle = objReader.GetDateTime(10)
            If Not .IsDBNull(11) Then objContenant.DateExtreme = BaseDAL.EncodeString(objReader.GetString(11))
            If Not .IsDBNull(12) Then objContenant.IdExpediteur = objReader.GetInt64(12)
            If Not .IsDBNull(13) Then objContenant.Confidentiel = CBool(BaseDAL.EncodeString(objReader.GetString(13)))
            If Not .IsDBNull(14) Then objContenant.ConserverHistorique = CBool(BaseDAL.EncodeString(objReader.GetString(14)))
            If Not .IsDBNull(15) Then objContenant.IdSerieDeContenants = objReader.GetInt64(15)
            If Not .IsDBNull(16) Then objContenant.IdUniteAdministrative = objReader.GetInt64(16)
            If Not .IsDBNull(17) Then objContenant.IdLocalisationEtendue = objReader.GetInt64(17)
            If Not .IsDBNull(18) Then objContenant.StatutCourant = CInt(BaseDAL.EncodeString(objReader.GetString(18)))
            If Not .IsDBNull(19) Then objContenant.IdDepot = objReader.GetInt64(19)

            ' The depot code is resolved in priority order. A direct IdDepot wins. Otherwise the
            ' depot of the extended location is used. With neither, the code is an empty string.
            If objContenant.IdDepot > 0 Then
                objContenant.CodeDepot = DepotContexte.ObtenirUnDepot(Session, objContenant.IdDepot).Code
            Else
                If objContenant.IdLocalisationEtendue > 0 Then
                    Dim objDepot As Depot
                    objLocalisationEtendueProvider = New LocalisationEtendueContexte

                    ' Looks up the extended location only to reach its IdDepot.
                    laLocalisationEtendue = objLocalisationEtendueProvider.ObtenirLocalisationEtendue(objContenant.IdLocalisationEtendue, False)

                    objDepot = DepotContexte.ObtenirUnDepot(Session, laLocalisationEtendue.IdDepot)
                    ' If the depot is not found, CodeDepot keeps its default value rather than
                    ' being set to an empty string.
                    If objDepot IsNot Nothing Then
                        objContenant.CodeDepot = objDepot.Code
                    End If
                Else
                    objContenant.CodeDepot = String.Empty
                End If
            End If

            ' Calls the inherited FetchObjet once the container's own columns are filled.
            Me.FetchObjet(objContenant)

            ' The Int64 id is used as a Boolean, so any nonzero id triggers the lookup and zero or
            ' an unset id skips it.
            If objContenant.IdUniteAdministrative Then
                With UniteAdministrative.GetUniteAdministrative(Me.Session, objContenant.IdUniteAdministrative)
                    objContenant.CodeUniteAdministrative = .Code
                End With
            End If

        End With


        ' Returned through the function name, which is equivalent to Return objContenant.
        CreateContenantFromDataReader = objContenant

    End Function


    ''' <summary>
    ''' Mise à jour de l'état du contenant selon suppression
    ''' </summary>
    ''' <param name="idContenant"></param>
    ''' <param name="Etat"></param>
    ''' <param name="DateReelleModif"></param>
    Public Sub MAJEtatContenant(ByVal idContenant As Int64, ByVal Etat As Int64, ByVal DateReelleModif As Boolean) Implements IDeclassementContenantDAL.MAJEtatContenant

        Dim mycmd As New SqlCommand
        Dim param As New SqlParameter

        Try
            'Building the Update command
            With mycmd
                .CommandType = CommandType.Text
                .Connection = Me.ConnectionMSSQL

                ' Bound before execution, so the update belongs to the session's current
                ' transaction.
                Me.Session.BindToTransaction(mycmd)

                ' With Etat = 2 and DateReelleModif = True the text becomes "UPDATE
                ' SYGID_CONTENANT SET ETAT = @Etat, DATEREELLE = @DateReelle WHERE IDCONTENANT =
                ' @idContenant".
                .CommandText = "UPDATE SYGID_CONTENANT SET "
                .CommandText &= "ETAT = @Etat"
                MssqlCommun.AddParamToCommand(mycmd, "Etat", SqlDbType.BigInt, Etat)

                If DateReelleModif Then
                    .CommandText &= ", DATEREELLE = @DateReelle"
                    ' Stamps the real date with the current local time of the machine running this
                    ' code, not the server's clock.
                    MssqlCommun.AddParamToCommand(mycmd, "DateReelle", SqlDbType.DateTime, Now)
                End If

                .CommandText &= " WHERE IDCONTENANT = @idContenant"
                MssqlCommun.AddParamToCommand(mycmd, "idContenant", SqlDbType.BigInt, idContenant)

                ' The affected row count is not checked, so an unknown idContenant updates nothing
                ' and raises no error.
                .ExecuteNonQuery()
            End With

        Catch ex As Exception
            m_logger.Error("Erreur à l'éxécution de la fonction MAJEtatContenant", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MAJEtatContenant") & ex.Message, ex)

        Finally
            ' Disposed whether the update succeeded or threw.
            If mycmd IsNot Nothing Then mycmd.Dispose()
        End Try
    End Sub

#End Region
End Class
