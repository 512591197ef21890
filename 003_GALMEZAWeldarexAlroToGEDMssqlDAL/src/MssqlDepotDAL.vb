' Reads and writes depot rows in the SYGID_DEPOT table of a SQL Server database and maps each row
' to a Depot entity through one reader-to-entity converter, CreateObject. Every command is created
' on the Session connection and passed to Session.BindToTransaction before it runs, so all work
' joins whatever transaction the session holds. Reads share one select statement joined to
' SYGID_EMPLACEMENT for the location title, and CreateObject reads that statement's columns by
' position, so the two must change together. The three search methods first run a count query to
' fill totalRecords, then stream the sorted matches and keep only the requested page. Read
' failures are logged and rethrown as DAL exceptions.
Imports GALMEZA.Weldarex.AlroTo.Ged.Facades
Imports System.Data.SqlClient
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

''' <summary>
''' Inherits Session, MyTableConfiguration and EncodeString from BaseDAL and implements the
''' IDepotDAL contract used by callers.
''' </summary>
Public Class MssqlDepotDAL
    Inherits BaseDAL
    Implements IDepotDAL

    ''' <summary>
    ''' Format text whose {0} receives a command name; the caller appends the caught exception
    ''' message after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Sql data source: "
    ''' <summary>
    ''' Shared by all instances, so every MssqlDepotDAL logs through the same logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger
    Private insertQuery As String = "insert into SYGID_DEPOT (Idconvention, Code, Description, IdEmplacement, creele, creepar, modifiele, modifiepar, MasqueNoContenant, MasqueLocalisation, GenererNoContenant) values (@idconvention, @code, @description, @idemplacement, @Creele, @CreePar, @Modifiele, @ModifiePar, @MasqueNoContenant, @MasqueLocalisation, @GenererNoContenant) SET @Id = SCOPE_IDENTITY()"
    ''' <summary>
    ''' Deletes by primary key only; no dependent rows are touched by this statement.
    ''' </summary>
    Private deleteQuery As String = "delete SYGID_DEPOT where idDepot  = @iddepot"
    ''' <summary>
    ''' CREELE and CREEPAR are left out of the update, so the creation audit values written at
    ''' insert stay as they are.
    ''' </summary>
    Private updateQuery As String = "update SYGID_DEPOT set Code = @code, Description = @description, IdEmplacement = @idemplacement, idconvention = @idconvention, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar, MASQUENOCONTENANT=@MasqueNoContenant, MASQUELOCALISATION=@MasqueLocalisation, GENERERNOCONTENANT=@GenererNoContenant where idDepot = @iddepot"
    ''' <summary>
    ''' The column order here is the contract with CreateObject, which reads index 0 as IDDEPOT
    ''' through index 12 as GENERERNOCONTENANT; the LEFT OUTER JOIN keeps depots whose location has
    ''' no matching SYGID_EMPLACEMENT row, with a NULL NOMEMPLACEMENT.
    ''' </summary>
    Private selectQuery As String = "SELECT U.IDDEPOT, U.CODE AS CODE, U.DESCRIPTION AS DESCRIPTION, U.IDEMPLACEMENT AS IDEMPLACEMENT, E.TITRE AS NOMEMPLACEMENT, U.CREELE, U.CREEPAR, U.MODIFIELE, U.MODIFIEPAR, U.IDCONVENTION, U.MASQUENOCONTENANT, U.MASQUELOCALISATION, U.GENERERNOCONTENANT FROM SYGID_DEPOT U LEFT OUTER JOIN SYGID_EMPLACEMENT E ON U.IDEMPLACEMENT = E.IDEMPLACEMENT"
    ''' <summary>
    ''' Uses the same join as selectQuery so that a WHERE clause built for one, including one on
    ''' E.Titre, works unchanged on the other and the count matches the rows later paged.
    ''' </summary>
    Private countQuery As String = "SELECT COUNT(*) FROM SYGID_DEPOT U LEFT OUTER JOIN SYGID_EMPLACEMENT E ON U.IDEMPLACEMENT = E.IDEMPLACEMENT"

    ''' <summary>
    ''' La connection utilisée par MssqlDepotDAL.
    ''' </summary>
    ''' <value>The data source connection.</value>
    ''' <returns>The connection.</returns>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' CType throws InvalidCastException if the session connection is not a SqlConnection,
            ' so the Sql-specific methods below require a SQL Server session.
            Return CType(Session.Connection, SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Créer un nouveau depot dans la table
    ''' </summary>
    ''' <param name="unite">Le dépot à sauvegarder</param>
    Public Sub CreerUnDepot(ByVal unite As Depot) Implements IDepotDAL.CreerUnDepot
        ' The command is created through MyTableConfiguration.Handler with the delegate and the
        ' operation name "CreerUnDepot"; any exception from that call goes straight to the caller.
        Dim command As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "CreerUnDepot")
        Dim leparameter As IDataParameter = command.CreateParameter()

        command.CommandText = Me.insertQuery
        Session.BindToTransaction(command)
        '-- id folder convention
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "idconvention"
        'Nous rendons "IdConvention" facultatif, car certains type de privilèges 
        'n'en ont pas (par exemple: Privilège espace de classement)
        leparameter.Value = IIf(unite.IdConvention <> 0, unite.IdConvention, DBNull.Value)
        ' IIf returns Object, so the parameter holds either the boxed Long or DBNull.Value; for
        ' example IdConvention 0 is stored as NULL and IdConvention 42 as 42.
        command.Parameters.Add(leparameter)

        '-- Code du depot
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "code"
        leparameter.Value = unite.Code
        command.Parameters.Add(leparameter)

        '-- Description du depot
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "description"
        leparameter.Value = unite.DepotDescription
        command.Parameters.Add(leparameter)

        '-- Id d'un emplacement 
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "idemplacement"
        ' The location id is carried in the entity's Id property, the same property CreateObject
        ' fills from column 3 (IDEMPLACEMENT).
        leparameter.Value = unite.Id
        command.Parameters.Add(leparameter)

        '-- creele
        '-- creere par
        '-- modifiele 
        '-- modifiepar
        unite.ModifyDateCreeUserProperties()
        ' ModifyDateCreeUserProperties is called just above so that the four audit parameters
        ' below take the values as they stand after that call.
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "Creele"
        leparameter.Value = unite.CreerLe
        command.Parameters.Add(leparameter)

        leparameter = command.CreateParameter()
        leparameter.ParameterName = "CreePar"
        leparameter.Value = unite.CreerPar
        command.Parameters.Add(leparameter)


        leparameter = command.CreateParameter()
        leparameter.ParameterName = "Modifiele"
        leparameter.Value = unite.ModifieLe
        command.Parameters.Add(leparameter)

        leparameter = command.CreateParameter()
        leparameter.ParameterName = "ModifiePar"
        leparameter.Value = unite.ModifiePar
        command.Parameters.Add(leparameter)

        '-- PersonaliseMasqueNoContenant
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "MasqueNoContenant"
        leparameter.Value = unite.pdMasqueNoContenant
        command.Parameters.Add(leparameter)

        '-- PersonaliseMasqueLocalisation
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "MasqueLocalisation"
        leparameter.Value = unite.pdMasqueLocalisation
        command.Parameters.Add(leparameter)

        '-- GenererNoContenant
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "GenererNoContenant"
        ' The flag is stored as a single character, '1' for True and '0' for False; CreateObject
        ' turns it back into a Boolean with MssqlCommun.SetBooleanFromChar.
        leparameter.Value = IIf(unite.IspdGenererNoContenant, "1"c, "0"c)
        command.Parameters.Add(leparameter)


        ' -- Paramètre out qui retournera l'Id du depot créé
        leparameter = New SqlParameter("@Id", SqlDbType.BigInt)
        ' Marked Output so that, after execution, its Value holds what SCOPE_IDENTITY() returned
        ' for the inserted row.
        leparameter.Direction = ParameterDirection.Output
        command.Parameters.Add(leparameter)

        '-- Exécution
        MyTableConfiguration.Handler(AddressOf command.ExecuteNonQuery, "CreerUnDepot")
        ' leparameter still points at the @Id output parameter here, so the new identity is copied
        ' back into the caller's Depot; the caller sees DepotId only after this line.
        unite.DepotId = CType(leparameter.Value, Long)

        ' Disposal happens only when execution succeeds, since there is no Try block around the
        ' calls above.
        If Not (command Is Nothing) Then
            command.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Retourne la liste de tous les depots
    ''' </summary>
    ''' <returns> Une liste de depots dans un List (Of Depot)</returns>
    Public Function GetListeDepot() As List(Of Depot) Implements IDepotDAL.GetListeDepot
        ' Unfiltered select: every depot in the table is returned, across all conventions.
        Dim command As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "GetListDepot")
        command.CommandText = Me.selectQuery
        Session.BindToTransaction(command)
        ' ExecuteSelectCommand both runs and disposes the command, so it must not be reused after
        ' this return.
        Return ExecuteSelectCommand(command)
    End Function

    Public Function GetListeDepotPar(ByVal idconvention As Long) As List(Of Depot) Implements IDepotDAL.GetListeDepotPar
        Dim command As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "GetListeDepotPar")
        Dim leparameter As IDataParameter
        ' The filter is appended to the shared select; for idconvention 7 the final statement ends
        ' with WHERE U.IDCONVENTION = 7, supplied through @idconv.
        command.CommandText = Me.selectQuery & " WHERE U.IDCONVENTION = @idconv "
        Session.BindToTransaction(command)

        leparameter = command.CreateParameter()
        leparameter.ParameterName = "idconv"
        leparameter.Value = idconvention
        command.Parameters.Add(leparameter)

        ' Returns an empty list when no depot belongs to that convention, never Nothing.
        Return ExecuteSelectCommand(command)
    End Function


    ''' <summary>
    ''' Retourne la liste de tous les depots d'un emplacement donné
    ''' </summary>
    ''' <returns> Une liste de depots dans un List (Of Depot)</returns>
    Public Function GetDepositListByLocation(idLocation As Long) As List(Of Depot) Implements IDepotDAL.GetDepositListByLocation
        ' The command is created under the operation name "GetListeDepotPar", the same name used
        ' by the convention filter above.
        Dim command As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "GetListeDepotPar")
        Dim leparameter As IDataParameter
        ' Filters on the depot's own location column, so depots whose location has no
        ' SYGID_EMPLACEMENT row are still found.
        command.CommandText = Me.selectQuery & " WHERE U.IDEMPLACEMENT = @idEmplacement "
        Session.BindToTransaction(command)

        leparameter = command.CreateParameter()
        leparameter.ParameterName = "idEmplacement"
        leparameter.Value = idLocation
        command.Parameters.Add(leparameter)

        Return ExecuteSelectCommand(command)
    End Function

    ''' <summary>
    ''' Cette méthode permet d'exécurer une selecte command et de retourner les 
    ''' entités trouvées sous forme de liste
    ''' </summary>
    Private Function ExecuteSelectCommand(ByVal aCommand As IDbCommand) As List(Of Depot)
        ' The list is created before the Try, so a query with no rows yields an empty list rather
        ' than Nothing.
        Dim lesDepot As New List(Of Depot)
        Dim lereader As IDataReader = Nothing

        Try
            ' The command must already carry its text, parameters and transaction; callers set all
            ' three before passing it in.
            lereader = aCommand.ExecuteReader()
            While lereader.Read
                ' Each row is mapped in the column order of selectQuery, so any command passed
                ' here must select those same columns in that order.
                Dim unDepot As Depot = CreateObject(lereader)
                lesDepot.Add(unDepot)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ExecuteSelectCommand'", ex)
            ' The original exception is logged first, then replaced by the exception built by
            ' MyTableConfiguration.GetDALException for this operation name.
            Throw MyTableConfiguration.GetDALException("ExecuteSelectCommand", ex)
        Finally
            ' The Finally block runs on success and on failure, so the command is disposed and the
            ' reader closed in either case.
            If Not (aCommand Is Nothing) Then
                aCommand.Dispose()
            End If
            If Not (lereader Is Nothing) AndAlso Not (lereader.IsClosed) Then
                lereader.Close()
            End If
        End Try
        ' Reached only when no exception occurred; on failure the Catch has already thrown.
        Return lesDepot
    End Function

    ''' <summary>
    ''' Met à jour un dépot
    ''' </summary>
    ''' <param name="unite">Le dépot à mettre à jour</param>
    Public Sub MettreAJourUnDepot(ByVal unite As Depot) Implements IDepotDAL.MettreAJourUnDepot
        ' The update identifies the row only by @iddepot, so the Depot passed in must carry a
        ' DepotId already set, for example by CreerUnDepot or CreateObject.
        Dim command As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "MettreAJourUnDepot")
        Dim leparameter As IDataParameter

        command.CommandText = Me.updateQuery
        Session.BindToTransaction(command)


        ' Parameters are bound by name, so the order in which they are added here need not follow
        ' the order of the placeholders in updateQuery.
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "code"
        leparameter.Value = unite.Code
        command.Parameters.Add(leparameter)

        leparameter = command.CreateParameter()
        leparameter.ParameterName = "description"
        leparameter.Value = unite.DepotDescription
        command.Parameters.Add(leparameter)

        leparameter = command.CreateParameter()
        leparameter.ParameterName = "idemplacement"
        ' As in the insert, the location id comes from the entity's Id property.
        leparameter.Value = unite.Id
        command.Parameters.Add(leparameter)

        leparameter = command.CreateParameter()
        leparameter.ParameterName = "idconvention"
        'Nous rendons "idconvention" facultatif, car certains type de privilèges 
        'n'en ont pas (par exemple: Privilège espace de classement)
        leparameter.Value = IIf(unite.IdConvention <> 0, unite.IdConvention, DBNull.Value)
        command.Parameters.Add(leparameter)

        '-- modifiele
        '-- modifiepar
        unite.ModifyDateModifUserProperties()
        ' ModifyDateModifUserProperties is called just above so that Modifiele and ModifiePar take
        ' the values as they stand after that call.
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "Modifiele"
        leparameter.Value = unite.ModifieLe
        command.Parameters.Add(leparameter)

        leparameter = command.CreateParameter()
        leparameter.ParameterName = "ModifiePar"
        leparameter.Value = unite.ModifiePar
        command.Parameters.Add(leparameter)

        leparameter = command.CreateParameter()
        leparameter.ParameterName = "iddepot"
        ' If no row has this DepotId, ExecuteNonQuery affects zero rows and no error is raised
        ' here.
        leparameter.Value = unite.DepotId
        command.Parameters.Add(leparameter)

        '-- PersonaliseMasqueNoContenant
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "MasqueNoContenant"
        leparameter.Value = unite.pdMasqueNoContenant
        command.Parameters.Add(leparameter)

        '-- PersonaliseMasqueLocalisation
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "MasqueLocalisation"
        leparameter.Value = unite.pdMasqueLocalisation
        command.Parameters.Add(leparameter)

        '-- GenererNoContenant
        leparameter = command.CreateParameter()
        leparameter.ParameterName = "GenererNoContenant"
        leparameter.Value = IIf(unite.IspdGenererNoContenant, "1"c, "0"c)
        command.Parameters.Add(leparameter)

        ' The affected-row count returned by ExecuteNonQuery is not examined.
        MyTableConfiguration.Handler(AddressOf command.ExecuteNonQuery, "MettreAJourUnDepot")

        If Not (command Is Nothing) Then
            command.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Retourne un depot par son Id
    ''' </summary>
    ''' <param name="id">Id du depot recherché</param>
    ''' <returns>un depot</returns>
    Public Function ObtenirUnDepot(ByVal id As Long) As Depot Implements IDepotDAL.ObtenirUnDepot
        ' The command is created and its parameter prepared before the Try, so failures in these
        ' first steps propagate unwrapped and are not logged here.
        Dim command As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "ObtenirUnDepot")
        Dim leparameter As IDataParameter = command.CreateParameter()
        Dim reader As IDataReader = Nothing
        Dim retour As Depot = Nothing
        ' The filter column is left unqualified; the parameter receives the id passed in, for
        ' example 15 gives where IdDepot = 15.
        command.CommandText = selectQuery & " where IdDepot = @iddepot "
        Session.BindToTransaction(command)
        leparameter.ParameterName = "iddepot"
        leparameter.Value = id
        command.Parameters.Add(leparameter)
        Try
            ' SingleRow asks the provider for at most one row, which is all the key lookup needs.
            reader = command.ExecuteReader(CommandBehavior.SingleRow)
            ' When no row matches, retour stays Nothing and Nothing is returned, so callers must
            ' check for it.
            If reader.Read Then
                retour = CreateObject(reader)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirUnDepot'", ex)
            Throw MyTableConfiguration.GetDALException("ObtenirUnDepot", ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
            If Not (reader Is Nothing) AndAlso Not (reader.IsClosed) Then
                reader.Close()
            End If
        End Try
        ' Returns either the mapped depot or Nothing; errors never reach this line because the
        ' Catch rethrows.
        Return retour
    End Function

    ''' <summary>
    ''' Suppression d'un depot
    ''' </summary>
    ''' <param name="unite">Depot a supprimer</param>
    Public Sub SupprimerUnDepot(ByVal unite As Depot) Implements IDepotDAL.SupprimerUnDepot
        ' Only DepotId is read from the entity; its other properties play no part in the delete.
        Dim command As IDbCommand = MyTableConfiguration.Handler(AddressOf Session.Connection.CreateCommand, "SupprimerUnDepot")
        Dim leparameter As IDataParameter = command.CreateParameter()
        command.CommandText = Me.deleteQuery
        Session.BindToTransaction(command)
        leparameter.ParameterName = "iddepot"
        leparameter.Value = unite.DepotId
        command.Parameters.Add(leparameter)

        ' Deleting an id that no longer exists affects zero rows and raises no error here.
        MyTableConfiguration.Handler(AddressOf command.ExecuteNonQuery, "SupprimerUnDepot")

        If Not (command Is Nothing) Then
            command.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Récupère une liste d'id de localisation à partir d'un dépot selon la convention en cours
    ''' </summary>
    ''' <param name="idDepot">Le dépot</param>
    ''' <param name="idConvention">La convention</param>
    ''' <returns>Une liste d'Id de localisation</returns>
    Public Function GetListLocationByIdDepot(idDepot As Long, ByVal idConvention As Long) As SortableBindingList(Of Double) Implements IDepotDAL.GetListLocationByIdDepot
        ' Ids are returned as Double even though the column values are read as 64-bit integers.
        Dim retour As New SortableBindingList(Of Double)

        ' Three TOP 1 selects joined by UNION ALL give at most three rows: one from
        ' SYGID_LOCALISATIONDEBASE, one from SYGID_LOCALISATIONETENDUE and one container id from
        ' SYGID_CONTENANT, whose convention is taken from the joined OBJET row; an empty result
        ' means none of the three holds a row for this depot and convention.
        Dim sqlQuery As String = "SELECT TOP 1 V1.IDLOCALISATIONDEBASE FROM SYGID_LOCALISATIONDEBASE V1 WHERE (V1.idConvention = @idConvention and V1.iddepot = @idDepot) UNION ALL SELECT TOP 1 V2.IDLOCALISATIONETENDUE FROM SYGID_LOCALISATIONETENDUE V2 WHERE (V2.idConvention = @idConvention and V2.iddepot = @idDepot) UNION ALL SELECT TOP 1 V3.IDCONTENANT FROM SYGID_CONTENANT V3 INNER JOIN OBJET V4 ON V3.IDCONTENANT = V4.ID WHERE V4.idconvention = @idConvention AND V3.iddepot = @iddepot"

        Dim objReader As SqlDataReader = Nothing
        Dim command As SqlCommand = Nothing

        Try
            command = New SqlCommand
            command.CommandType = CommandType.Text
            ' Uses the raw session connection cast to SqlConnection, so this method also requires
            ' a SQL Server session.
            command.Connection = CType(Session.Connection, SqlConnection)
            Session.BindToTransaction(command)
            command.CommandText = sqlQuery
            ' MssqlCommun.AddParamToCommand adds the value with an explicit BigInt type, matching
            ' the Long arguments.
            MssqlCommun.AddParamToCommand(command, "idConvention", SqlDbType.BigInt, idConvention)
            MssqlCommun.AddParamToCommand(command, "idDepot", SqlDbType.BigInt, idDepot)
            ' The reader is plain forward-only; rows arrive in whatever order the union produces,
            ' since the statement has no ORDER BY.
            objReader = command.ExecuteReader()

            While (objReader.Read())
                ' Only column 0 of each row is read; the three branches of the union each supply
                ' one id column.
                retour.Add(CreateIDLocalisationBaseFromDataReader(objReader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListLocationByIdDepot'", ex)
            ' The message passes the text "GetAllUniteAdmSecurity" as the command name into
            ' ERRORMESSAGE, followed by the inner exception's message.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllUniteAdmSecurity") & ex.Message, ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
            If Not (objReader Is Nothing) AndAlso Not (objReader.IsClosed) Then
                objReader.Close()
            End If
        End Try

        ' Holds between zero and three ids, one per matching table.
        Return retour
    End Function

    ''' <summary>
    ''' Permet de rechercher un dépot par son code
    ''' </summary>
    ''' <param name="Code">  le code du dépot</param>
    ''' <param name="pageSize">La taille des pages pour la pagination</param>
    ''' <param name="pageIndex">l'index de la page en cours</param>
    ''' <param name="totalRecords">Le nombre total de dépots trouvés</param>
    ''' <returns>un liste de dépots</returns>
    Public Function FindDepotByCode(ByVal Code As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, idConvention As Long) As SortableBindingList(Of Depot) Implements IDepotDAL.FindDepotByCode
        ' totalRecords is ByRef: it is set from the count query even when the page that follows is
        ' empty.
        Dim lecommand As SqlCommand = Nothing
        Dim commandcount As SqlCommand = Nothing
        Dim lereader As SqlDataReader = Nothing
        Dim lesdepots As New SortableBindingList(Of Depot)

        Try
            '-- La recherche est insensible à la case pour plus de confort.
            commandcount = New SqlCommand()
            ' Both commands use the same SqlConnection and are bound to the session transaction,
            ' so the count and the page see the same data within that transaction.
            commandcount.Connection = Me.DataSourceConnection
            commandcount.CommandType = CommandType.Text
            Session.BindToTransaction(commandcount)
            ' Lowercasing the column and the value makes the match case-insensitive whatever the
            ' column collation is.
            commandcount.CommandText = Me.countQuery & " where lower(U.Code) like @Code AND U.IDCONVENTION = @IdConvention "
            MssqlCommun.AddParamToCommand(commandcount, "IdConvention", SqlDbType.BigInt, idConvention)
            ' When the text holds neither % nor _, a trailing % turns it into a prefix search:
            ' "AB" becomes "ab%" and matches "ABC" and "ab-01"; when it holds one, the text is
            ' used as a LIKE pattern as typed, so "a_c" matches "abc" but not "abcd".
            If (Code.IndexOfAny(New Char() {"%"c, "_"c})) = -1 Then
                MssqlCommun.AddParamToCommand(commandcount, "Code", SqlDbType.NVarChar, Code.ToLower() + "%")
            Else
                MssqlCommun.AddParamToCommand(commandcount, "Code", SqlDbType.NVarChar, Code.ToLower())
            End If
            ' ExecuteScalar returns the COUNT(*) of the same filter used for the page, so
            ' totalRecords counts all matches, not just those on the page.
            totalRecords = CType(commandcount.ExecuteScalar(), Integer)

            ' Skipping the second query when nothing matches returns an empty list and leaves
            ' lecommand Nothing, which the Finally block allows for.
            If (totalRecords <= 0) Then
                Return lesdepots
            End If

            lecommand = New SqlCommand()
            lecommand.Connection = Me.DataSourceConnection
            lecommand.CommandType = CommandType.Text
            Session.BindToTransaction(lecommand)
            ' The same pattern logic is repeated so the paged rows match exactly what was counted;
            ' rows are sorted by Code so page boundaries stay stable between calls.
            lecommand.CommandText = Me.selectQuery & " where lower(U.Code) like @Code AND U.IDCONVENTION = @IdConvention order by Code asc "
            MssqlCommun.AddParamToCommand(lecommand, "IdConvention", SqlDbType.BigInt, idConvention)
            If (Code.IndexOfAny(New Char() {"%"c, "_"c})) = -1 Then
                MssqlCommun.AddParamToCommand(lecommand, "Code", SqlDbType.NVarChar, Code.ToLower() + "%")
            Else
                MssqlCommun.AddParamToCommand(lecommand, "Code", SqlDbType.NVarChar, Code.ToLower())
            End If
            lereader = lecommand.ExecuteReader()
            Dim count As Integer = 0
            ' pageIndex is zero-based: with pageSize 10 and pageIndex 2, indexMin is 20 and
            ' indexMax is 29, so rows 0 to 19 are skipped and rows 20 to 29 are kept.
            Dim indexMin As Integer = pageSize * pageIndex
            Dim indexMax As Integer = indexMin + pageSize - 1
            While lereader.Read()
                ' Rows before indexMin are still read from the stream, just not mapped, because
                ' paging happens on the client and not in SQL.
                If (count >= indexMin) Then
                    Dim unDepot As Depot = Me.CreateObject(lereader)
                    lesdepots.Add(unDepot)
                End If
                count += 1
                ' After the tenth kept row in the example above, count becomes 30, which exceeds
                ' 29, and reading stops.
                If (count > indexMax) Then
                    ' Cancelling the command before leaving the loop asks the server to stop
                    ' sending the remaining rows, which would otherwise be drained when the reader
                    ' closes.
                    lecommand.Cancel()
                    Exit While
                End If
            End While
        Catch ex As Exception
            ' Only the exception message is logged here, without a method name, and the rethrown
            ' DALException carries the same message.
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If Not (lecommand Is Nothing) Then
                lecommand.Dispose()
            End If
            If Not (commandcount Is Nothing) Then
                commandcount.Dispose()
            End If
            If Not (lereader Is Nothing) AndAlso Not (lereader.IsClosed) Then
                lereader.Close()
            End If
        End Try
        ' Holds at most pageSize depots; it is empty when the page index lies past the last match.
        Return lesdepots
    End Function

    ''' <summary>
    ''' Permet de récupérer un dépot par son Code (insensible à la casse)
    ''' </summary>
    ''' <param name="code">Le code</param>
    ''' <returns>Un depot</returns>
    Public Function FindDepotByCodeExactly(ByVal code As String, idConvention As Long) As Depot Implements IDepotDAL.FindDepotByCodeExactly
        ' Unlike FindDepotByCode, the code is matched by equality, so % and _ are taken as plain
        ' characters and no trailing % is added.
        Dim command As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim retour As Depot = Nothing
        Try
            '-- La recherche est insensible à la case pour plus de confort.
            command = New SqlCommand
            command.Connection = DataSourceConnection
            command.CommandType = CommandType.Text
            Session.BindToTransaction(command)
            ' If several depots in the convention share the same code regardless of case, ordering
            ' by idDepot descending makes the one with the highest id the one returned.
            command.CommandText = selectQuery & " where lower(U.Code) = @code and U.IDCONVENTION = @idconvention order by idDepot desc"
            ' Parameters are matched to @code and @idconvention by name; SQL Server compares
            ' parameter names without regard to case in this setup, as the mixed casing here shows
            ' the statement relies on.
            MssqlCommun.AddParamToCommand(command, "Code", SqlDbType.NVarChar, code.ToLower)
            MssqlCommun.AddParamToCommand(command, "IdConvention", SqlDbType.BigInt, idConvention)
            reader = command.ExecuteReader
            ' Only the first row is read; when nothing matches, Nothing is returned.
            If (reader.Read()) Then
                retour = CreateObject(reader)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FindDepotByCodeExactly'", ex)
            ' A null code makes ToLower throw inside the Try, so it also surfaces as a
            ' DALException after being logged.
            Throw New DALException(ex.Message, ex)
        Finally
            If Not (command Is Nothing) Then
                command.Dispose()
            End If
            If Not (reader Is Nothing) AndAlso Not (reader.IsClosed) Then
                reader.Close()
            End If
        End Try

        Return retour
    End Function

    ''' <summary>
    ''' Permet de recherche un dépot par sa description
    ''' </summary>
    ''' <param name="Description"> la description pour faire la recherche</param>
    ''' <param name="pageSize">La taille des pages pour la pagination</param>
    ''' <param name="pageIndex">l'index de la page en cours</param>
    ''' <param name="totalRecords">Le nombre total de dépots trouvés</param>
    ''' <returns>Un liste des dépots</returns>
    Public Function FindDepotByDescription(ByVal Description As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, idConvention As Long) As SortableBindingList(Of Depot) Implements IDepotDAL.FindDepotByDescription
        Dim lecommand As SqlCommand = Nothing
        Dim commandcount As SqlCommand = Nothing

        Dim lereader As SqlDataReader = Nothing
        Dim lesdepots As New SortableBindingList(Of Depot)

        Try
            '-- La recherche est insensible à la case pour plus de confort.
            commandcount = New SqlCommand()
            commandcount.Connection = Me.DataSourceConnection
            commandcount.CommandType = CommandType.Text
            Session.BindToTransaction(commandcount)
            ' Same two-step scheme as FindDepotByCode, applied to the Description column: count
            ' first, then page.
            commandcount.CommandText = Me.countQuery & " where lower(U.Description) like @Description AND U.IDCONVENTION = @IdConvention "
            MssqlCommun.AddParamToCommand(commandcount, "IdConvention", SqlDbType.BigInt, idConvention)

            ' "entre" becomes "entre%" and finds descriptions starting with that text; "%entre%"
            ' is kept as is and finds descriptions containing it anywhere.
            If (Description.IndexOfAny(New Char() {"%"c, "_"c})) = -1 Then
                MssqlCommun.AddParamToCommand(commandcount, "Description", SqlDbType.NVarChar, Description.ToLower() + "%")
            Else
                MssqlCommun.AddParamToCommand(commandcount, "Description", SqlDbType.NVarChar, Description.ToLower())
            End If

            ' A null Description makes IndexOfAny throw before this line, which the Catch wraps in
            ' a DALException.
            totalRecords = CType(commandcount.ExecuteScalar(), Integer)

            If (totalRecords <= 0) Then
                Return lesdepots
            End If

            lecommand = New SqlCommand()
            lecommand.Connection = Me.DataSourceConnection
            lecommand.CommandType = CommandType.Text
            Session.BindToTransaction(lecommand)
            ' Sorted by Description so that the same pageIndex returns the same slice on each call
            ' while the data does not change.
            lecommand.CommandText = Me.selectQuery & " where lower(U.Description) like @Description AND U.IDCONVENTION = @IdConvention order by Description asc "
            MssqlCommun.AddParamToCommand(lecommand, "IdConvention", SqlDbType.BigInt, idConvention)
            If (Description.IndexOfAny(New Char() {"%"c, "_"c})) = -1 Then
                MssqlCommun.AddParamToCommand(lecommand, "Description", SqlDbType.NVarChar, Description.ToLower() + "%")
            Else
                MssqlCommun.AddParamToCommand(lecommand, "Description", SqlDbType.NVarChar, Description.ToLower())
            End If
            lereader = lecommand.ExecuteReader()
            Dim count As Integer = 0
            ' Same zero-based paging as in FindDepotByCode: pageSize 5 and pageIndex 0 keep rows 0
            ' to 4.
            Dim indexMin As Integer = pageSize * pageIndex
            Dim indexMax As Integer = indexMin + pageSize - 1
            ' The loop also ends on its own when the reader runs out of rows, leaving a partial
            ' last page.
            While lereader.Read()
                If (count >= indexMin) Then
                    Dim unDepot As Depot = Me.CreateObject(lereader)
                    lesdepots.Add(unDepot)
                End If
                count += 1
                If (count > indexMax) Then
                    lecommand.Cancel()
                    Exit While
                End If
            End While
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If Not (lecommand Is Nothing) Then
                lecommand.Dispose()
            End If
            If Not (commandcount Is Nothing) Then
                commandcount.Dispose()
            End If
            If Not (lereader Is Nothing) AndAlso Not (lereader.IsClosed) Then
                lereader.Close()
            End If
        End Try
        Return lesdepots
    End Function

    ''' <summary>
    ''' Recherche un dépot par son emplacement (titre)
    ''' </summary>
    ''' <param name="Titre">Le titre de l'emplacement</param>
    ''' <param name="pageSize">La taille des pages pour la pagination</param>
    ''' <param name="pageIndex">l'index de la page en cours</param>
    ''' <param name="totalRecords">Le nombre total de dépots trouvés</param>
    ''' <returns>Une liste de depot</returns>
    Public Function FindDepotByEmplacement(ByVal Titre As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, idConvention As Long) As SortableBindingList(Of Depot) Implements IDepotDAL.FindDepotByEmplacement
        ' The search text is matched against the location title from the joined SYGID_EMPLACEMENT
        ' table, not against any column of SYGID_DEPOT.
        Dim lecommand As SqlCommand = Nothing
        Dim commandcount As SqlCommand = Nothing
        Dim lereader As SqlDataReader = Nothing
        Dim lesDepots As New SortableBindingList(Of Depot)
        Try
            commandcount = New SqlCommand()
            commandcount.Connection = Me.DataSourceConnection
            commandcount.CommandType = CommandType.Text
            Session.BindToTransaction(commandcount)
            ' Depots without a matching location row have a NULL E.Titre, which never satisfies
            ' LIKE, so they are neither counted nor listed here.
            commandcount.CommandText = Me.countQuery & " where lower(E.Titre) like @Titre AND U.IDCONVENTION = @IdConvention "
            MssqlCommun.AddParamToCommand(commandcount, "IdConvention", SqlDbType.BigInt, idConvention)
            If (Titre.IndexOfAny(New Char() {"%"c, "_"c})) = -1 Then
                MssqlCommun.AddParamToCommand(commandcount, "Titre", SqlDbType.NVarChar, Titre.ToLower() + "%")
            Else
                MssqlCommun.AddParamToCommand(commandcount, "Titre", SqlDbType.NVarChar, Titre.ToLower())
            End If
            totalRecords = CType(commandcount.ExecuteScalar(), Integer)
            If (totalRecords <= 0) Then
                Return lesDepots
            End If
            lecommand = New SqlCommand()
            lecommand.Connection = Me.DataSourceConnection
            lecommand.CommandType = CommandType.Text
            Session.BindToTransaction(lecommand)
            ' Sorting follows the location title, so depots sharing a location are grouped
            ' together in the pages.
            lecommand.CommandText = Me.selectQuery & " where lower(E.Titre) like @Titre AND U.IDCONVENTION = @IdConvention order by Titre asc "
            MssqlCommun.AddParamToCommand(lecommand, "IdConvention", SqlDbType.BigInt, idConvention)
            If (Titre.IndexOfAny(New Char() {"%"c, "_"c})) = -1 Then
                MssqlCommun.AddParamToCommand(lecommand, "Titre", SqlDbType.NVarChar, Titre.ToLower() + "%")
            Else
                MssqlCommun.AddParamToCommand(lecommand, "Titre", SqlDbType.NVarChar, Titre.ToLower())
            End If
            ' The reader is opened only after the count showed at least one match.
            lereader = lecommand.ExecuteReader()
            Dim count As Integer = 0
            ' With pageSize 20 and pageIndex 1, indexMin is 20 and indexMax is 39.
            Dim indexMin As Integer = pageSize * pageIndex
            Dim indexMax As Integer = indexMin + pageSize - 1
            While lereader.Read()
                If (count >= indexMin) Then
                    Dim unDepot As Depot = Me.CreateObject(lereader)
                    lesDepots.Add(unDepot)
                End If
                count += 1
                If (count > indexMax) Then
                    lecommand.Cancel()
                    Exit While
                End If
            End While
        Catch ex As Exception
            m_logger.Error(ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If Not (lecommand Is Nothing) Then
                lecommand.Dispose()
            End If
            If Not (commandcount Is Nothing) Then
                commandcount.Dispose()
            End If
            If Not (lereader Is Nothing) AndAlso Not (lereader.IsClosed) Then
                lereader.Close()
            End If
        End Try
        Return lesDepots
    End Function

#Region "Méthodes de création d'objet"

    ''' <summary>
    ''' La méthode CreateObject transforme un jeu de donnée (dataReader) en entité dépot
    ''' </summary>
    ''' <param name="reader">Le dataReader</param>
    ''' <returns>Une entité Depot</returns>
    Protected Function CreateObject(ByVal reader As IDataReader) As Depot
        ' Properties whose column is NULL are left at whatever value a new Depot holds by default.
        Dim unUniteDoc As New Depot

        '-- IdDepot
        unUniteDoc.DepotId = reader.GetInt64(0)

        ' Columns are read by ordinal, so this block depends on the exact column order of
        ' selectQuery.
        With reader
            '-- Code
            If (Not .IsDBNull(1)) Then
                ' Every string column passes through BaseDAL.EncodeString before it reaches the
                ' entity.
                unUniteDoc.Code = BaseDAL.EncodeString(.GetString(1))
            End If
            '-- Description
            If (Not .IsDBNull(2)) Then
                unUniteDoc.DepotDescription = BaseDAL.EncodeString(.GetString(2))
            End If
            '-- IdEmplacement
            unUniteDoc.Id = .GetInt64(3)
            'Il faut tester pour ne pas récupérer de DBNull, ce qui engendre une erreur. Au cas où cela pourrait 
            'arriver lors de tests, nous protégeons par sureté cette propriété.
            If (Not .IsDBNull(4)) Then
                '-- Titre de l'emplacement (vient de la table SYGID_EMPLACEMENT)
                unUniteDoc.Titre = BaseDAL.EncodeString(.GetString(4))
            End If
            '-- creele
            If (Not .IsDBNull(5)) Then
                ' Dates are read only when present; the GetDateTime calls throw on DBNull, hence
                ' the checks.
                unUniteDoc.CreerLe = .GetDateTime(5)
            End If
            '-- creerpar
            If (Not .IsDBNull(6)) Then
                unUniteDoc.CreerPar = BaseDAL.EncodeString(.GetString(6))
            End If
            '-- modifiele 
            If (Not .IsDBNull(7)) Then
                unUniteDoc.ModifieLe = .GetDateTime(7)
            End If
            '-- modifiepar
            If (Not .IsDBNull(8)) Then
                unUniteDoc.ModifiePar = BaseDAL.EncodeString(.GetString(8))
            End If

            '-- idconvention
            If (Not .IsDBNull(9)) Then
                ' When the column is NULL, IdConvention keeps its default. The insert and update
                ' send DBNull.Value for a zero IdConvention.
                unUniteDoc.IdConvention = .GetInt64(9)
            End If

            '-- MasqueNoContenant
            If (Not .IsDBNull(10)) Then
                ' The two mask columns are optional and stay at their default when NULL.
                unUniteDoc.pdMasqueNoContenant = BaseDAL.EncodeString(.GetString(10))
            End If

            '-- MasqueLocalisation
            If (Not .IsDBNull(11)) Then
                unUniteDoc.pdMasqueLocalisation = BaseDAL.EncodeString(.GetString(11))
            End If


            '-- GenererNoContenant
            If (Not .IsDBNull(12)) Then
                ' The stored character is turned back into the Boolean written as "1" or "0" by
                ' the insert and update.
                unUniteDoc.IspdGenererNoContenant = MssqlCommun.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(12)))
            End If
        End With
        ' Called once per row by each read method above, so every Depot they return is built here.
        Return unUniteDoc
    End Function

    ''' <summary>
    ''' Lit l'identifiant de la première colonne du reader
    ''' </summary>
    ''' <param name="objReader">Le reader</param>
    ''' <returns>L'identifiant lu</returns>
    Private Shared Function CreateIDLocalisationBaseFromDataReader(ByRef objReader As SqlDataReader) As Double
        ' The value goes through a LocalisationDeBase instance's IdDepot property before being
        ' returned.
        Dim macle As New LocalisationDeBase

        With objReader
            ' Column 0 is read as a 64-bit integer, which matches each branch of the union in
            ' GetListLocationByIdDepot.
            macle.IdDepot = .GetInt64(0)
        End With

        ' The Long is widened to Double when returned, matching the SortableBindingList(Of Double)
        ' filled by the caller.
        Return macle.IdDepot
    End Function

#End Region
End Class
