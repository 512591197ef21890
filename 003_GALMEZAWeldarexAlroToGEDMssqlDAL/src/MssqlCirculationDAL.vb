' Maps rows of SYGID_CIRCULATION to Circulation entities over SQL Server, with insert, update,
' delete and select operations, and leaves type-specific lookups and row building to subclasses.
' Each command is bound to the session transaction before it runs. Reads go through
' GetCirculationList, which executes the command, turns each row into an entity through the
' subclass's CreateObject (which calls CreatePartialObject for the shared columns), and disposes
' the command. Columns are read by position through COLS, so the select lists and the enum must
' keep the same order. A subclass may replace selectClause with a joined query that appends one
' extra column at position TYPECIRCULATION.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.Entite
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Public MustInherit Class MssqlCirculationDAL
    Inherits BaseDAL
    Implements ICirculationDAL
    ''' <summary>
    ''' Column list in the exact order of COLS. CreatePartialObject reads by position, so adding or
    ''' moving a column here means changing the enum too. The C alias matches fromCirculationBase.
    ''' </summary>
    Friend selectCirculationBase As String = "C.IDCIRCULATION, C.IDCONVENTION, C.RESERVATIONEMPRUNT, C.EMPRUNTEUR, C.TELEPHONE, C.POSTE, C.SORTIE, C.RETOURPREVU, C.RETOUR, C.ENHISTORIQUE, C.CREELE, C.CREEPAR, C.MODIFIELE, C.MODIFIEPAR, C.COURRIEL, C.REMARQUE "
    ''' <summary>
    ''' Same columns without the alias, for outer queries that select from a derived table whose
    ''' columns already carry these names.
    ''' </summary>
    Friend selectCirculationBase2 As String = "IDCIRCULATION, IDCONVENTION, RESERVATIONEMPRUNT, EMPRUNTEUR, TELEPHONE, POSTE, SORTIE, RETOURPREVU, RETOUR, ENHISTORIQUE, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, COURRIEL, REMARQUE "
    Friend fromCirculationBase As String = " FROM SYGID_CIRCULATION C "
    ''' <summary>
    ''' Default select for the list and lookup methods. It is a field so a subclass constructor can
    ''' swap in a joined query. Field initializers run before the derived constructor body, so the
    ''' replacement is what every later call sees.
    ''' </summary>
    Friend selectClause As String = "SELECT " & selectCirculationBase & fromCirculationBase
    Private deleteClause As String = "DELETE FROM SYGID_CIRCULATION WHERE IDCIRCULATION = @idcirculation"
    ''' <summary>
    ''' CREELE and CREEPAR are not in the SET list, so the creation audit survives updates. Each
    ''' placeholder here gets a parameter in MettreAJourUneCirculation.
    ''' </summary>
    Private updateClause As String = "UPDATE " & " SYGID_CIRCULATION " & " SET  " & " IDCONVENTION = @idconvention, RESERVATIONEMPRUNT = @reservationemprunt, EMPRUNTEUR = @emprunteur, TELEPHONE = @telephone, POSTE = @poste, SORTIE = @sortie, RETOURPREVU = @retourprevu, ENHISTORIQUE = @enhistorique, RETOUR = @retour, courriel = @courriel, remarque = @remarque, MODIFIELE = @Modifiele, MODIFIEPAR = @ModifiePar" & " WHERE IDCIRCULATION = @idcirculation"
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
    ''' <summary>
    ''' Positions of the result columns. 0 to 15 follow selectCirculationBase, and 16
    ''' (TYPECIRCULATION) is the column a subclass query appends after them, such as
    ''' IDDOSSIERPHYSIQUE.
    ''' </summary>
    Enum COLS
        IDCIRCULATION
        IDCONVENTION
        RESERVATIONEMPRUNT
        EMPRUNTEUR
        TELEPHONE
        POSTE
        SORTIE
        RETOURPREVU
        RETOUR
        ENHISTORIQUE
        CREELE
        CREEPAR
        MODIFIELE
        MODIFIEPAR
        COURRIEL
        REMARQUE
        TYPECIRCULATION
    End Enum
    ''' <summary>
    ''' Inserts one row and writes the generated key back to unite.Id, so callers and overrides that
    ''' insert dependent rows can use the id as soon as this returns. Optional text and dates are
    ''' sent as DBNull when unset. Database errors are logged and rethrown as DALException.
    ''' </summary>
    Public Overridable Sub CreerUneCirculation(ByVal unite As Circulation) Implements ICirculationDAL.CreerUneCirculation
        Dim sqlcommand As New SqlCommand()
        Dim lParam As SqlParameter = Nothing
        sqlcommand.CommandType = CommandType.Text
        sqlcommand.Connection = CType(Session.Connection, SqlConnection)
        Session.BindToTransaction(sqlcommand)
        ' SET @Id = SCOPE_IDENTITY() runs in the same batch and returns, through the output
        ' parameter, the identity produced by this insert's scope.
        sqlcommand.CommandText = "INSERT INTO SYGID_CIRCULATION (IDCONVENTION, RESERVATIONEMPRUNT, EMPRUNTEUR, TELEPHONE, COURRIEL, REMARQUE, POSTE, SORTIE, RETOURPREVU, ENHISTORIQUE, RETOUR, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR) VALUES (@idconvention, @reservationemprunt, @emprunteur, @telephone, @courriel, @remarque, @poste, @sortie, @retourprevu, @enhistorique, @retour, @Creele, @CreePar, @Modifiele, @ModifiePar) SET @Id = SCOPE_IDENTITY()"
        lParam = New SqlParameter("@idconvention", SqlDbType.BigInt)
        lParam.Value = unite.IdConvention
        sqlcommand.Parameters.Add(lParam)
        lParam = New SqlParameter("@reservationemprunt", SqlDbType.Char)
        ' Stored as a single letter, for example EMPRUNTE becomes 'E' and RETOUR becomes 'L'.
        lParam.Value = convertEtatReservationTo(unite.ReservationEmprunt)
        sqlcommand.Parameters.Add(lParam)
        lParam = New SqlParameter("@emprunteur", SqlDbType.VarChar)
        lParam.Value = unite.Emprunteur
        sqlcommand.Parameters.Add(lParam)
        lParam = New SqlParameter("@telephone", SqlDbType.VarChar)
        If unite.Telephone Is Nothing Then
            lParam.Value = Convert.DBNull
        Else
            lParam.Value = unite.Telephone
        End If
        sqlcommand.Parameters.Add(lParam)
        lParam = New SqlParameter("@courriel", SqlDbType.VarChar)
        If unite.Courriel Is Nothing Then
            lParam.Value = Convert.DBNull
        Else
            lParam.Value = unite.Courriel
        End If
        sqlcommand.Parameters.Add(lParam)
        lParam = New SqlParameter("@remarque", SqlDbType.VarChar)
        If unite.Remarque Is Nothing Then
            lParam.Value = Convert.DBNull
        Else
            lParam.Value = unite.Remarque
        End If
        sqlcommand.Parameters.Add(lParam)
        lParam = New SqlParameter("@poste", SqlDbType.VarChar)
        If unite.Poste Is Nothing Then
            lParam.Value = Convert.DBNull
        Else
            lParam.Value = unite.Poste
        End If
        sqlcommand.Parameters.Add(lParam)
        lParam = New SqlParameter("@sortie", SqlDbType.DateTime)
        lParam.Value = unite.Sortie
        sqlcommand.Parameters.Add(lParam)
        lParam = New SqlParameter("@retourprevu", SqlDbType.DateTime)
        ' Comparing with Nothing tests for the type's default value, so an unset expected-return
        ' date is stored as NULL rather than as that default.
        If unite.RetourPrevu = Nothing Then
            lParam.Value = Convert.DBNull
        Else
            lParam.Value = unite.RetourPrevu
        End If
        sqlcommand.Parameters.Add(lParam)
        lParam = New SqlParameter("@enhistorique", SqlDbType.VarChar)
        ' The flag is stored as the character '1' or '0'. CreatePartialObject reads back only "1"
        ' as True.
        lParam.Value = IIf(unite.EstHistorique, "1"c, "0"c)
        sqlcommand.Parameters.Add(lParam)
        lParam = New SqlParameter("@retour", SqlDbType.DateTime)
        If unite.Retour = Nothing Then
            lParam.Value = Convert.DBNull
        Else
            lParam.Value = unite.Retour
        End If
        sqlcommand.Parameters.Add(lParam)
        ' Must run before the four audit parameters below, because they read CreerLe, CreerPar,
        ' ModifieLe and ModifiePar from the entity at this point.
        unite.ModifyDateCreeUserProperties()
        lParam = sqlcommand.CreateParameter()
        lParam.ParameterName = "Creele"
        lParam.Value = unite.CreerLe
        sqlcommand.Parameters.Add(lParam)

        lParam = sqlcommand.CreateParameter()
        lParam.ParameterName = "CreePar"
        lParam.Value = unite.CreerPar
        sqlcommand.Parameters.Add(lParam)
        lParam = sqlcommand.CreateParameter()
        lParam.ParameterName = "Modifiele"
        lParam.Value = unite.ModifieLe
        sqlcommand.Parameters.Add(lParam)

        lParam = sqlcommand.CreateParameter()
        lParam.ParameterName = "ModifiePar"
        lParam.Value = unite.ModifiePar
        sqlcommand.Parameters.Add(lParam)
        ' Parametre OUTPUT
        lParam = New SqlParameter("@Id", SqlDbType.BigInt)
        ' Output direction makes the value assigned by SET @Id readable after execution.
        lParam.Direction = ParameterDirection.Output
        sqlcommand.Parameters.Add(lParam)
        Try
            Call sqlcommand.ExecuteNonQuery()
            ' If ExecuteNonQuery throws, this line is skipped and the entity keeps its previous
            ' Id.
            unite.Id = CLng(lParam.Value)
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'CreerUneCirculation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "CreerUneCirculation") + ex.Message, ex)
        Finally
            If (sqlcommand IsNot Nothing) Then
                sqlcommand.Dispose()
                sqlcommand = Nothing
            End If
        End Try
    End Sub
    Public Overridable Function GetListeCirculation() As List(Of Circulation) Implements ICirculationDAL.GetListeCirculation
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "GetListeCirculation")
        command.CommandText = selectClause
        Session.BindToTransaction(command)
        Return Me.GetCirculationList(command)
    End Function
    ''' <summary>
    ''' Rewrites every column except the creation audit in the row whose IDCIRCULATION equals
    ''' unite.Id. If that id does not exist, no row changes. Parameters come from CreateParameter,
    ''' which starts each value at Nothing, and a value is only set when the entity has data.
    ''' </summary>
    Public Sub MettreAJourUneCirculation(ByVal unite As Circulation) Implements ICirculationDAL.MettreAJourUneCirculation
        Dim sqlcmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "MettreAjourUneCirculation")
        sqlcmd.CommandText = updateClause
        Session.BindToTransaction(sqlcmd)
        Dim param As IDataParameter = CreateParameter(sqlcmd, "idconvention")
        ' An IdConvention of 0 leaves this parameter at Nothing instead of a number. A null
        ' Emprunteur below is handled the same way.
        If (unite.IdConvention <> 0) Then
            param.Value = unite.IdConvention
        End If
        param = CreateParameter(sqlcmd, "reservationemprunt")
        param.Value = convertEtatReservationTo(unite.ReservationEmprunt)
        param = CreateParameter(sqlcmd, "emprunteur")
        If (unite.Emprunteur IsNot Nothing) Then
            param.Value = unite.Emprunteur
        End If
        param = CreateParameter(sqlcmd, "telephone")
        If unite.Telephone Is Nothing Then
            param.Value = Convert.DBNull
        Else
            param.Value = unite.Telephone
        End If

        param = CreateParameter(sqlcmd, "poste")
        If unite.Poste Is Nothing Then
            param.Value = Convert.DBNull
        Else
            param.Value = unite.Poste
        End If
        param = CreateParameter(sqlcmd, "sortie")
        param.Value = unite.Sortie
        param = CreateParameter(sqlcmd, "retourprevu")
        If (unite.RetourPrevu = Nothing) Then
            param.Value = Convert.DBNull
        Else
            param.Value = unite.RetourPrevu
        End If
        param = CreateParameter(sqlcmd, "enhistorique")
        param.Value = IIf(unite.EstHistorique, "1"c, "0"c)
        param = CreateParameter(sqlcmd, "retour")
        If (unite.Retour = Nothing) Then
            param.Value = Convert.DBNull
        Else
            param.Value = unite.Retour
        End If
        param = CreateParameter(sqlcmd, "courriel")
        If unite.Courriel Is Nothing Then
            param.Value = Convert.DBNull
        Else
            param.Value = unite.Courriel
        End If
        param = CreateParameter(sqlcmd, "remarque")
        If unite.Remarque Is Nothing Then
            param.Value = Convert.DBNull
        Else
            param.Value = unite.Remarque
        End If
        ' Refreshes the modification audit before it is read into Modifiele and ModifiePar. The
        ' creation fields are not touched.
        unite.ModifyDateModifUserProperties()
        param = sqlcmd.CreateParameter
        param.ParameterName = "Modifiele"
        param.Value = unite.ModifieLe
        sqlcmd.Parameters.Add(param)
        param = sqlcmd.CreateParameter
        param.ParameterName = "ModifiePar"
        param.Value = unite.ModifiePar
        sqlcmd.Parameters.Add(param)
        ' Key of the WHERE clause, so unite.Id must come from an earlier insert or read.
        param = CreateParameter(sqlcmd, "idcirculation")
        param.Value = unite.Id
        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf sqlcmd.ExecuteNonQuery, "MettreAjourUneCirculation")
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'MettreAJourUneCirculation'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "MettreAJourUneCirculation") + ex.Message, ex)
        Finally
            If (sqlcmd IsNot Nothing) Then
                sqlcmd.Dispose()
                sqlcmd = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Adds a named parameter with a Nothing value to the command and returns it, so the caller
    ''' only sets Value when it has one.
    ''' </summary>
    Private Function CreateParameter(ByVal aCommand As IDbCommand, ByVal variable As String) As IDataParameter
        Dim param As IDbDataParameter = aCommand.CreateParameter
        param.ParameterName = variable
        param.Value = Nothing
        aCommand.Parameters.Add(param)
        Return param
    End Function
    ''' <summary>
    ''' Fetches by key through the common read path. The entity is returned only when exactly one
    ''' row comes back, and zero rows give Nothing. Under the subclass's joined select, only
    ''' circulations that have a link row are found.
    ''' </summary>
    Public Function ObtenirUneCirculation(ByVal id As Long) As Circulation Implements ICirculationDAL.ObtenirUneCirculation
        Dim Command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "ObtenirUneCirculation")
        Command.CommandText = selectClause + " WHERE C.IDCIRCULATION = @id"
        Dim param As IDataParameter = Command.CreateParameter
        Session.BindToTransaction(Command)
        param.ParameterName = "id"
        param.Value = id
        Command.Parameters.Add(param)
        Dim uneCirculation As Circulation = Nothing
        ' GetCirculationList disposes the command in its Finally block.
        Dim mycirculations As List(Of Circulation) = GetCirculationList(Command)
        If (mycirculations.Count = 1) Then
            uneCirculation = mycirculations.Item(0)
        End If
        If (Command IsNot Nothing) Then
            Command.Dispose()
            Command = Nothing
        End If
        Return uneCirculation
    End Function
    ''' <summary>
    ''' Deletes the base row by unite.Id. The command is bound to the session transaction, as the
    ''' subclass's deletion of its link row is.
    ''' </summary>
    Public Overridable Sub SupprimerUneCirculation(ByVal unite As Circulation) Implements ICirculationDAL.SupprimerUneCirculation
        Dim sqlcmd As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "supprimerUneCirculation")
        sqlcmd.CommandText = deleteClause
        Session.BindToTransaction(sqlcmd)
        Dim param As IDataParameter = sqlcmd.CreateParameter()
        param.ParameterName = "idcirculation"
        param.Value = unite.Id
        sqlcmd.Parameters.Add(param)
        MyTableConfiguration.Handler(Of Integer)(AddressOf sqlcmd.ExecuteNonQuery, "SupprimerUneCirculation")
        If (sqlcmd IsNot Nothing) Then
            sqlcmd.Dispose()
            sqlcmd = Nothing
        End If
    End Sub
    Public Overridable Function GetListeCirculation(ByVal idConvention As Long) As List(Of Circulation) Implements ICirculationDAL.GetListeCirculation
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "GetListeCirculation")
        ' Lists the circulations of one convention. The parameter name must match @idconvention in
        ' the text.
        command.CommandText = selectClause + " WHERE C.IDCONVENTION = @idconvention "
        Session.BindToTransaction(command)
        Dim param As IDataParameter = command.CreateParameter()
        param.ParameterName = "idconvention"
        param.Value = idConvention
        command.Parameters.Add(param)
        Return Me.GetCirculationList(command)
    End Function
    Public Overridable Function ChercherListeCirculationPar(ByVal idType As Long) As List(Of Circulation) Implements ICirculationDAL.ChercherListeCirculationPar
        ' idType is not used here, and the result is the unfiltered list from selectClause. The
        ' subclass overrides this with a filter on its link table.
        Return GetListeCirculation()
    End Function
    Public Overridable Function EstEmpruntable(ByVal typeId As Long) As Boolean Implements ICirculationDAL.EstEmpruntable
        ' Returns True when the query finds no row in state 'E'. Only the row count decides the
        ' result.
        Return GetListCirculationSelect(typeId, selectClause + " WHERE C.IDCIRCULATION = @idtype and C.RESERVATIONEMPRUNT = 'E' ").Count = 0
    End Function
    ''' <summary>
    ''' Left to subclasses, which build the join and filter for their own circulation type.
    ''' </summary>
    Public MustOverride Function GetDernierEmprunt(ByVal idtype As Long) As Circulation Implements ICirculationDAL.GetDernierEmprunt
    Public MustOverride Function GetDerniereActiveCirculation(ByVal idtype As Long) As Circulation Implements ICirculationDAL.GetDerniereActiveCirculation
    Public MustOverride Function ChercherListeActiveCirculationPar(ByVal idType As Long) As List(Of Circulation) Implements ICirculationDAL.ChercherListeActiveCirculationPar
    Public MustOverride Function ChercherListeHistoriqueCirculation(ByVal idType As Long) As List(Of Circulation) Implements ICirculationDAL.ChercherListeHistoriqueCirculation

#Region " Méthodes Protected "
    Public MustOverride Function GetDossierPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As ArrayList Implements ICirculationDAL.GetDossierPhysiqueObjetGedList
    Public MustOverride Function GetDocumentPhysiqueObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As ArrayList Implements ICirculationDAL.GetDocumentPhysiqueObjetGedList
    Public MustOverride Function GetContenuSommaireObjetGedList(ByVal idConvention As Long, ByVal idList As List(Of Long)) As ArrayList Implements ICirculationDAL.GetContenuSommaireObjetGedList
    ''' <summary>
    ''' Copies the columns shared by all circulation types into an entity the subclass created,
    ''' reading by COLS position. A NULL column leaves the matching property at whatever value the
    ''' entity already holds.
    ''' </summary>
    Protected Sub CreatePartialObject(ByVal item As IDataReader, ByVal circObj As Circulation)
        With item
            circObj.Id = .GetInt64(COLS.IDCIRCULATION)
            If (.IsDBNull(COLS.IDCONVENTION) = False) Then
                circObj.IdConvention = .GetInt64(COLS.IDCONVENTION)
            End If
            If (.IsDBNull(COLS.RESERVATIONEMPRUNT) = False) Then
                ' The Char conversion uses the first character of the text, for example "R" maps
                ' to RESERVE.
                circObj.ReservationEmprunt = convertCharToEtatReservation(CType(MssqlCirculationDAL.EncodeString(.GetString(COLS.RESERVATIONEMPRUNT)), Char))
            End If
            If (.IsDBNull(COLS.EMPRUNTEUR) = False) Then
                circObj.Emprunteur = MssqlCirculationDAL.EncodeString(.GetString(COLS.EMPRUNTEUR))
            End If
            If (.IsDBNull(COLS.TELEPHONE) = False) Then
                circObj.Telephone = MssqlCirculationDAL.EncodeString(.GetString(COLS.TELEPHONE))
            End If
            If (.IsDBNull(COLS.POSTE) = False) Then
                circObj.Poste = MssqlCirculationDAL.EncodeString(.GetString(COLS.POSTE))
            End If
            If (.IsDBNull(COLS.SORTIE) = False) Then
                circObj.Sortie = .GetDateTime(COLS.SORTIE)
            End If
            If (.IsDBNull(COLS.RETOURPREVU) = False) Then
                circObj.RetourPrevu = .GetDateTime(COLS.RETOURPREVU)
            End If
            If (.IsDBNull(COLS.ENHISTORIQUE) = False) Then
                ' Anything other than "1", including "0", reads as False.
                circObj.EstHistorique = (.GetString(COLS.ENHISTORIQUE) = "1")
            End If
            If (.IsDBNull(COLS.CREELE) = False) Then
                circObj.CreerLe = .GetDateTime(COLS.CREELE)
            End If
            If (.IsDBNull(COLS.CREEPAR) = False) Then
                circObj.CreerPar = MssqlCirculationDAL.EncodeString(.GetString(COLS.CREEPAR))
            End If


            If (.IsDBNull(COLS.MODIFIELE) = False) Then
                circObj.ModifieLe = .GetDateTime(COLS.MODIFIELE)
            End If
            If (.IsDBNull(COLS.MODIFIEPAR) = False) Then
                circObj.ModifiePar = MssqlCirculationDAL.EncodeString(.GetString(COLS.MODIFIEPAR))
            End If
            If (.IsDBNull(COLS.RETOUR) = False) Then
                circObj.Retour = .GetDateTime(COLS.RETOUR)
            End If
            If (.IsDBNull(COLS.COURRIEL) = False) Then
                circObj.Courriel = MssqlCirculationDAL.EncodeString(.GetString(COLS.COURRIEL))
            End If
            If (.IsDBNull(COLS.REMARQUE) = False) Then
                circObj.Remarque = MssqlCirculationDAL.EncodeString(.GetString(COLS.REMARQUE))
            End If
        End With
    End Sub
    ''' <summary>
    ''' RETOUR, and any state not listed, is stored as 'L'. This must stay the inverse of
    ''' convertCharToEtatReservation, or a saved state would read back differently.
    ''' </summary>
    Private Function convertEtatReservationTo(ByVal etat As Circulation.ETATRESERVATION) As Char
        Dim res As Char = "L"c
        Select Case etat
            Case Circulation.ETATRESERVATION.EMPRUNTE
                res = "E"c
            Case Circulation.ETATRESERVATION.RESERVE
                res = "R"c
            Case Circulation.ETATRESERVATION.ANNULE
                res = "A"c
        End Select
        Return res
    End Function
    ''' <summary>
    ''' Inverse of convertEtatReservationTo. 'E', 'R' and 'A' map to their states, and any other
    ''' character, including 'L', gives RETOUR, so 'X' reads back as RETOUR.
    ''' </summary>
    Private Function convertCharToEtatReservation(ByVal value As Char) As Circulation.ETATRESERVATION
        Dim res As Circulation.ETATRESERVATION = Circulation.ETATRESERVATION.RETOUR
        If value = "E"c Then
            res = Circulation.ETATRESERVATION.EMPRUNTE
        ElseIf value = "R"c Then
            res = Circulation.ETATRESERVATION.RESERVE
        ElseIf value = "A"c Then
            res = Circulation.ETATRESERVATION.ANNULE
        End If
        Return res
    End Function
    ''' <summary>
    ''' Runs the command and builds one entity per row through CreateObject, in reader order. An
    ''' empty result gives an empty list, not Nothing. The command is disposed here on every path,
    ''' so callers must not reuse it. Failures are logged and rethrown through
    ''' MyTableConfiguration.GetDALException under the name GetListeCirculation, whichever method
    ''' called.
    ''' </summary>
    Protected Function GetCirculationList(ByVal aCommand As IDbCommand) As List(Of Circulation)
        Dim myCirculations As New List(Of Circulation)
        Dim reader As IDataReader = Nothing
        Try
            reader = aCommand.ExecuteReader()
            While (reader.Read())
                Dim circulation As Circulation = CreateObject(reader)
                myCirculations.Add(circulation)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l.exécution de la fonction 'GetCirculationList'", ex)
            Throw MyTableConfiguration.GetDALException("GetListeCirculation", ex)
        Finally
            If (aCommand IsNot Nothing) Then
                aCommand.Dispose()
                aCommand = Nothing
            End If
            If (reader IsNot Nothing) Then
                If Not reader.IsClosed Then
                    reader.Close()
                End If
            End If
        End Try
        Return myCirculations
    End Function
    Protected Function GetListCirculationBy(ByVal idType As Long, ByVal where As String) As List(Of Circulation)
        Return GetListCirculationSelect(idType, selectClause + where)
    End Function

    ''' <summary>
    ''' Runs a complete select text with one parameter named idtype bound to idType. The text
    ''' decides the columns, and they must follow the COLS order for CreateObject to read them.
    ''' </summary>
    Protected Function GetListCirculationSelect(ByVal idType As Long, ByVal sqlSelect As String) As List(Of Circulation)
        Dim Command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Session.Connection.CreateCommand, "GetListeCirculation")
        Command.CommandText = sqlSelect
        Session.BindToTransaction(Command)
        Dim param As IDataParameter = Command.CreateParameter
        param.ParameterName = "idtype"
        param.Value = idType
        Command.Parameters.Add(param)
        Return GetCirculationList(Command)
    End Function

    ''' <summary>
    ''' Builds the concrete entity for one reader row. The implementation shown calls
    ''' CreatePartialObject and then reads the appended column.
    ''' </summary>
    Protected MustOverride Function CreateObject(ByVal item As IDataReader) As Circulation
#End Region


End Class
