' Reads and writes extended-location rows of SYGID_LOCALISATIONETENDUE for the
' ILocalisationEtendueDAL contract. It builds its SQL text once in the constructor and adds a
' WHERE fragment for each query. Every command is built on Me.Session.Connection and passed to the
' session's BindToTransaction before it runs. All reads share one twelve-column layout, mapped by
' position either by ObtenirItems, which also runs and disposes the command, or by
' CreateLocalisationEtendueFromDataReader, which the paged Find methods call row by row. Each
' paged search first runs a COUNT with the same filter to fill totalRecords, then reads the
' ordered rows and keeps only the requested page; occupancy is derived in SQL from the number of
' SYGID_CONTENANT rows that point at each location.
Imports System.Data.SqlClient

Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql

''' <summary>
''' Holds only the shared logger and five SQL strings, so an instance carries no per-call state
''' besides that text.
''' </summary>
Public Class MssqlLocalisationEtendueDAL
    Inherits BaseDAL

    Implements ILocalisationEtendueDAL

    ''' <summary>
    ''' Shared by all instances. The read and search methods log here before wrapping errors in
    ''' DALException, while create, update and delete have no Try and let exceptions propagate
    ''' unlogged.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#Region "private attributes"

    ''' <summary>
    ''' Base SELECT with no WHERE clause, so every query adds text that starts with WHERE. Its
    ''' column order, from 0 (id) to 11 (depot code), is what both row readers index by position.
    ''' </summary>
    Private selectClause As String
    Private insertClause As String
    Private updateClause As String
    Private deleteClause As String

    ''' <summary>
    ''' COUNT(*) counterpart of selectClause; the paged Find methods use it to fill totalRecords.
    ''' </summary>
    Private selectCountClause As String

#End Region

#Region "Constructor"
#Region "Constructor"
    Public Sub New()
        ' ETAT is a correlated COUNT of containers for the row, not a stored column; the readers
        ' turn any count above zero into OCCCUPE and zero into Libre. The LEFT OUTER JOIN keeps
        ' locations that have no depot and gives them a NULL D.CODE in column 11.
        selectClause = "SELECT L.IDLOCALISATIONETENDUE, L.IDCONVENTION, L.CODE, L.DESCRIPTION, (SELECT COUNT(*) FROM SYGID_CONTENANT C WHERE C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE) AS ETAT, L.IDDEPOT, L.CREELE, L.CREEPAR, L.MODIFIELE, L.MODIFIEPAR, L.TJRSDISPONIBLE, D.CODE FROM SYGID_LOCALISATIONETENDUE L LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT"
        ' SET @Id = SCOPE_IDENTITY() runs in the same batch as the INSERT, so the output parameter
        ' receives the identity that this statement generated in this scope.
        insertClause = "INSERT INTO SYGID_LOCALISATIONETENDUE (IDCONVENTION, CODE, DESCRIPTION,  IDDEPOT, CREELE, CREEPAR, MODIFIELE, MODIFIEPAR, TJRSDISPONIBLE) VALUES (@idconvention, @code, @description, @iddepot, @Creele, @CreePar, @Modifiele, @ModifiePar, @tjrsdisponible) SET @Id = SCOPE_IDENTITY() "

        ' CREELE and CREEPAR are not in the SET list, so an update leaves the creation audit
        ' values untouched. Every other editable column is overwritten, and IDCONVENTION or
        ' IDDEPOT become NULL when the object holds 0.
        updateClause = "UPDATE SYGID_LOCALISATIONETENDUE SET IDCONVENTION = @idconvention, CODE = @code , DESCRIPTION = @description,  IDDEPOT = @iddepot, MODIFIELE=@Modifiele, MODIFIEPAR=@ModifiePar, TJRSDISPONIBLE=@tjrsdisponible WHERE IDLOCALISATIONETENDUE = @idlocalisationetendue "
        deleteClause = "DELETE FROM SYGID_LOCALISATIONETENDUE WHERE IDLOCALISATIONETENDUE = @idlocalisationetendue "
        ' Uses the same FROM and LEFT JOIN as selectClause, so a filter on D.Code or on L columns,
        ' appended to both, gives a count that agrees with the rows the paged read can return.
        selectCountClause = "SELECT count(*) FROM SYGID_LOCALISATIONETENDUE L LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT"

    End Sub
#End Region
#End Region
#Region "Implémentation des méthodes de ILocalisationEtendueDAL"

    ''' <summary>
    ''' Inserts a new row from objet and stamps its creation and modification audit values first. It
    ''' then writes the generated identity back into objet.IdLocalisationEtendue, so the same object
    ''' can be passed straight to the update or delete methods.
    ''' </summary>
    Public Sub CreerLocalisationEtendue(ByVal objet As LocalisationEtendue) Implements ILocalisationEtendueDAL.CreerLocalisationEtendue
        ' The command is obtained by handing the session connection's CreateCommand to
        ' MyTableConfiguration.Handler together with a label; execution further down goes through
        ' the same Handler.
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "CreerLocalisationEtendue")
        Dim param As IDataParameter = command.CreateParameter()

        command.CommandText = insertClause
        Me.Session.BindToTransaction(command)

        param = command.CreateParameter()
        param.ParameterName = "idconvention"
        ' IIf evaluates both branches and returns Object. An IdConvention of 0 is stored as NULL,
        ' and any other value, negatives included, is stored as given.
        param.Value = IIf(objet.IdConvention <> 0, objet.IdConvention, DBNull.Value)
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "code"
        param.Value = objet.Code
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "description"
        param.Value = objet.Description
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "iddepot"
        ' The depot test uses > 0, unlike the convention test: IdDepot = 0 or -1 both become NULL,
        ' while 7 is stored as 7.
        param.Value = IIf(objet.IdDepot > 0, objet.IdDepot, DBNull.Value)
        command.Parameters.Add(param)

        ' Must run before the four audit parameters are built, because each Value is read from
        ' objet at assignment time. Calling it later would bind the values the object held before
        ' the stamp.
        objet.ModifyDateCreeUserProperties()

        param = command.CreateParameter()
        param.ParameterName = "Creele"
        param.Value = objet.CreerLe
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "CreePar"
        param.Value = objet.CreerPar
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "Modifiele"
        param.Value = objet.ModifieLe
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "ModifiePar"
        param.Value = objet.ModifiePar
        command.Parameters.Add(param)
        param = command.CreateParameter()
        param.ParameterName = "TjrsDisponible"
        param.Value = objet.TjrsDisponible
        command.Parameters.Add(param)


        ' Built as a SqlParameter typed BigInt to match the identity read back after execution.
        ' Adding it requires that the command returned above is a SqlCommand.
        Dim p_idObject As IDataParameter = New SqlParameter("@Id", SqlDbType.BigInt)
        p_idObject.Direction = ParameterDirection.Output
        command.Parameters.Add(p_idObject)
        MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "CreerLocalisationEtendue ")

        ' The output value is only populated after execution. A DBNull here would make CLng throw
        ' InvalidCastException.
        objet.IdLocalisationEtendue = CLng(p_idObject.Value)

        If (Not command Is Nothing) Then
            command.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Overwrites every editable column of the row whose id is objet.IdLocalisationEtendue. The
    ''' affected-row count returned through Handler is not checked, so an id that matches no row
    ''' passes silently.
    ''' </summary>
    Public Sub MettreAJourLocalisationEtendue(ByVal objet As LocalisationEtendue) Implements ILocalisationEtendueDAL.MettreAJourLocalisationEtendue
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "MettreAJourLocalisation")
        Dim param As IDataParameter = command.CreateParameter()

        command.CommandText = updateClause
        Me.Session.BindToTransaction(command)
        param.ParameterName = "idconvention"
        param.Value = IIf(objet.IdConvention <> 0, objet.IdConvention, DBNull.Value)
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "code"
        param.Value = objet.Code
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "description"
        param.Value = objet.Description
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "iddepot"
        param.Value = IIf(objet.IdDepot > 0, objet.IdDepot, DBNull.Value)
        command.Parameters.Add(param)

        ' Refreshes only the modification audit values, before ModifieLe and ModifiePar are bound,
        ' so the new values reach the UPDATE.
        objet.ModifyDateModifUserProperties()

        param = command.CreateParameter()
        param.ParameterName = "Modifiele"
        param.Value = objet.ModifieLe
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "ModifiePar"
        param.Value = objet.ModifiePar
        command.Parameters.Add(param)

        param = command.CreateParameter()
        param.ParameterName = "TjrsDisponible"
        param.Value = objet.TjrsDisponible
        command.Parameters.Add(param)

        ' The WHERE clause matches on this id alone, so objet must already carry the id given by
        ' CreerLocalisationEtendue or read back by a query.
        param = command.CreateParameter()
        param.ParameterName = "idlocalisationetendue"
        param.Value = objet.IdLocalisationEtendue
        command.Parameters.Add(param)
        MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "MettreAJourLocalisatinEtendue")

        If (Not command Is Nothing) Then
            command.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Returns every location of one convention, in no defined order because there is no ORDER BY.
    ''' An unknown convention gives an empty list, not Nothing.
    ''' </summary>
    Public Function ObtenirListeLocalisationEtenduePar(ByVal idconvention As Long) As System.Collections.Generic.List(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.ObtenirListeLocalisationEtenduePar
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        Dim param As IDataParameter = command.CreateParameter()

        command.CommandText = selectClause & " WHERE L.IDCONVENTION = @idconvention "
        Me.Session.BindToTransaction(command)

        param.ParameterName = "idconvention"
        param.Value = idconvention
        command.Parameters.Add(param)

        Return ObtenirItems(command)
    End Function

    ''' <summary>
    ''' Deletes by id only and makes no check that the location is free. Whether SYGID_CONTENANT
    ''' rows that still reference it block the delete is decided by the database.
    ''' </summary>
    Public Sub SupprimerLocalisationEtendue(ByVal objet As LocalisationEtendue) Implements ILocalisationEtendueDAL.SupprimerLocalisationEtendue
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "SupprimerLocalisationEtendue")
        Dim param As IDataParameter = command.CreateParameter()

        command.CommandText = deleteClause
        Me.Session.BindToTransaction(command)

        param.ParameterName = "idlocalisationetendue"
        param.Value = objet.IdLocalisationEtendue
        command.Parameters.Add(param)
        MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "SupprimerLocalisationEtendue")
        If (Not command Is Nothing) Then
            command.Dispose()
        End If
    End Sub

#End Region 'Implémentation des méthodes de ILocalisationEtendueDAL

    ''' <summary>
    ''' Looks up one location by id through the shared reader path. It returns Nothing when no row
    ''' matches and the first row otherwise.
    ''' </summary>
    Public Function ObtenirLocalisationEtendue(ByVal idLocal As Long) As LocalisationEtendue Implements ILocalisationEtendueDAL.ObtenirLocalisationEtendue
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        Dim param As IDataParameter = command.CreateParameter()
        Dim localisationEtendue As LocalisationEtendue = Nothing
        command.CommandText = selectClause & " WHERE IDLOCALISATIONETENDUE = @idlocalisation "
        Me.Session.BindToTransaction(command)

        param.ParameterName = "idlocalisation"
        param.Value = idLocal
        command.Parameters.Add(param)

        ' ObtenirItems runs the query and disposes the command in its own Finally.
        Dim localisationsEtendue As System.Collections.Generic.List(Of LocalisationEtendue) = ObtenirItems(command)
        If localisationsEtendue.Count > 0 Then
            localisationEtendue = localisationsEtendue(0)
        End If

        If (Not command Is Nothing) Then
            command.Dispose()
        End If
        Return localisationEtendue
    End Function

    '''<summary>
    ''' Execute la commande SQL en parametre et creer la liste des localisations etendues à partir du datareader obtenu
    '''</summary>
    '''<returns>la liste des localisations etendues</returns>
    Protected Function ObtenirItems(ByVal acommand As IDbCommand) As System.Collections.Generic.List(Of LocalisationEtendue)
        Dim reader As IDataReader = Nothing
        Dim list As New System.Collections.Generic.List(Of LocalisationEtendue)
        Try

            ' Execution sits inside the Try, so SQL or connection errors are logged and rethrown
            ' as DALException with the original exception as inner exception, in the same way as
            ' mapping errors.
            reader = acommand.ExecuteReader()
            While reader.Read()

                Dim newLocal As New LocalisationEtendue()

                ' Column 0 is read without a null check and must be a non-null bigint. For the
                ' other columns, a NULL leaves the new object's property at its default.
                newLocal.IdLocalisationEtendue = reader.GetInt64(0)
                If Not reader.IsDBNull(1) Then newLocal.IdConvention = reader.GetInt64(1)
                If Not reader.IsDBNull(2) Then newLocal.Code = BaseDAL.EncodeString(reader.GetString(2))
                If Not reader.IsDBNull(3) Then newLocal.Description = BaseDAL.EncodeString(reader.GetString(3))

                ' COUNT(*) arrives as an int and CLng widens it. For example, 2 containers give
                ' OCCCUPE and 0 gives Libre.
                If Not reader.IsDBNull(4) Then
                    If CLng(reader.GetValue(4)) > 0 Then
                        newLocal.EtatCourant = LocalisationEtendue.ETAT.OCCCUPE
                    Else
                        newLocal.EtatCourant = LocalisationEtendue.ETAT.Libre
                    End If
                End If

                If Not reader.IsDBNull(5) Then newLocal.IdDepot = reader.GetInt64(5)
                If Not reader.IsDBNull(6) Then newLocal.CreerLe = reader.GetDateTime(6)
                If Not reader.IsDBNull(7) Then newLocal.CreerPar = BaseDAL.EncodeString(reader.GetString(7))
                If Not reader.IsDBNull(8) Then newLocal.ModifieLe = reader.GetDateTime(8)
                If Not reader.IsDBNull(9) Then newLocal.ModifiePar = BaseDAL.EncodeString(reader.GetString(9))

                ' NULL, or any text other than 1, becomes False.
                newLocal.TjrsDisponible = GetBoolValue(reader, 10)

                ' D.CODE comes from the LEFT JOIN and is NULL when the location has no depot,
                ' which leaves Depot unset.
                If Not reader.IsDBNull(11) Then newLocal.Depot = BaseDAL.EncodeString(reader.GetString(11))
                list.Add(newLocal)
            End While
            ' No rows give an empty list rather than Nothing, so callers can test Count directly.
            Return list

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirItems'", ex)
            Throw New DALException("obtenirListeLocalisationEtendue", ex)
        Finally
            ' Callers hand ownership of the command to this method: it is disposed here whether
            ' reading succeeds or fails, and before the reader is closed.
            If acommand IsNot Nothing Then
                acommand.Dispose()
            End If

            If Not reader Is Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                End If
            End If
        End Try

    End Function

    ''' <summary>
    ''' Casts the session connection for the SqlCommand-based methods. CType throws
    ''' InvalidCastException if the session holds a connection that is not a SqlConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return CType(Me.Session.Connection, SqlConnection)
        End Get
    End Property

    ''' <summary>
    ''' Returns a convention's locations that have no container at all, plus those flagged
    ''' TJRSDISPONIBLE = '1' whatever their containers. After the LEFT JOIN, C.IDLOCALISATIONETENDUE
    ''' is NULL only for a location with no container. DISTINCT collapses the repeats the join would
    ''' otherwise produce: a flagged location with three containers would appear three times. ETAT
    ''' is still a count, so such a flagged location comes back as OCCCUPE.
    ''' </summary>
    Public Function ObtenirLocalisationEtendueLibre(ByVal idconvention As Long) As System.Collections.Generic.List(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.ObtenirLocalisationEtendueLibre
        'le cas ou idlocalisationetendue (suite a une modification) mais lors de la modification 
        'il voit second contenant qui avait remplacer le premier ...
        Dim sqlCommand As String = "SELECT DISTINCT L.IDLOCALISATIONETENDUE, L.IDCONVENTION, L.CODE, L.DESCRIPTION, (SELECT COUNT(*) FROM SYGID_CONTENANT C WHERE C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE) ETAT, L.IDDEPOT, L.CREELE, L.CREEPAR, L.MODIFIELE, L.MODIFIEPAR, L.TJRSDISPONIBLE, D.CODE " & _
                                   "FROM SYGID_LOCALISATIONETENDUE L LEFT OUTER JOIN SYGID_CONTENANT C ON L.IDLOCALISATIONETENDUE = C.IDLOCALISATIONETENDUE LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT " & _
                                   "WHERE (L.IDCONVENTION = @idconvention) AND (C.IDLOCALISATIONETENDUE IS NULL OR L.TJRSDISPONIBLE = '1') "

        ' The text is a local string rather than selectClause, but it keeps the same twelve
        ' columns in the same order, which ObtenirItems relies on.
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        Dim paramConv As IDataParameter = command.CreateParameter()

        command.CommandText = sqlCommand
        Me.Session.BindToTransaction(command)

        paramConv.ParameterName = "idconvention"
        paramConv.Value = idconvention
        command.Parameters.Add(paramConv)

        Return ObtenirItems(command)
    End Function

    Public Function ObtenirLocalisationEtendueLibreParDepot(ByVal idconvention As Long, ByVal depot As Long) As System.Collections.Generic.List(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.ObtenirLocalisationEtendueLibreParDepot
        'le cas ou idlocalisationetendue (suite a une modification) mais lors de la modification 
        'il voit second contenant qui avait remplacer le premier ...
        Dim sqlCommand As String = "SELECT DISTINCT L.IDLOCALISATIONETENDUE, L.IDCONVENTION, L.CODE, L.DESCRIPTION, (SELECT COUNT(*) FROM SYGID_CONTENANT C WHERE C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE) ETAT, L.IDDEPOT, L.CREELE, L.CREEPAR, L.MODIFIELE, L.MODIFIEPAR, L.TJRSDISPONIBLE, D.CODE " & _
                                   "FROM SYGID_LOCALISATIONETENDUE L LEFT OUTER JOIN SYGID_CONTENANT C ON L.IDLOCALISATIONETENDUE = C.IDLOCALISATIONETENDUE LEFT OUTER JOIN SYGID_DEPOT D ON L.IDDEPOT = D.IDDEPOT " & _
                                   "WHERE (L.IDCONVENTION = @idconvention) AND (C.IDLOCALISATIONETENDUE IS NULL OR L.TJRSDISPONIBLE = '1') AND  D.IDDEPOT = @depot"

        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf Me.Session.Connection.CreateCommand, "ObtenirListeLocalisationEtenduePar")
        Dim paramConv As IDataParameter = command.CreateParameter()
        Dim paramDepot As IDataParameter = command.CreateParameter()

        command.CommandText = sqlCommand
        Me.Session.BindToTransaction(command)

        paramConv.ParameterName = "idconvention"
        paramConv.Value = idconvention
        command.Parameters.Add(paramConv)
        ' A depot id with no matching row gives an empty list rather than an error.
        paramDepot.ParameterName = "depot"
        paramDepot.Value = depot
        command.Parameters.Add(paramDepot)

        Return ObtenirItems(command)
    End Function

    ''' <summary>
    ''' Same positional mapping as the loop body of ObtenirItems, used by the paged searches that
    ''' drive the reader themselves; any change to the column order must be made in both. The reader
    ''' must already be positioned on a row.
    ''' </summary>
    Private Function CreateLocalisationEtendueFromDataReader(ByVal reader As IDataReader) As LocalisationEtendue
        Dim newLocal As New LocalisationEtendue()
        newLocal.IdLocalisationEtendue = reader.GetInt64(0)
        If Not reader.IsDBNull(1) Then newLocal.IdConvention = reader.GetInt64(1)
        If Not reader.IsDBNull(2) Then newLocal.Code = BaseDAL.EncodeString(reader.GetString(2))
        If Not reader.IsDBNull(3) Then newLocal.Description = BaseDAL.EncodeString(reader.GetString(3))
        If Not reader.IsDBNull(4) Then
            If CLng(reader.GetValue(4)) > 0 Then
                newLocal.EtatCourant = LocalisationEtendue.ETAT.OCCCUPE
            Else
                newLocal.EtatCourant = LocalisationEtendue.ETAT.Libre
            End If
        End If
        If Not reader.IsDBNull(5) Then newLocal.IdDepot = reader.GetInt64(5)
        If Not reader.IsDBNull(6) Then newLocal.CreerLe = reader.GetDateTime(6)
        If Not reader.IsDBNull(7) Then newLocal.CreerPar = BaseDAL.EncodeString(reader.GetString(7))
        If Not reader.IsDBNull(8) Then newLocal.ModifieLe = reader.GetDateTime(8)
        If Not reader.IsDBNull(9) Then newLocal.ModifiePar = BaseDAL.EncodeString(reader.GetString(9))

        newLocal.TjrsDisponible = GetBoolValue(reader, 10)

        If Not reader.IsDBNull(11) Then newLocal.Depot = BaseDAL.EncodeString(reader.GetString(11))
        Return newLocal
    End Function

    ''' <summary>
    ''' Pages through one convention's locations whose code starts with Code, or matches it when
    ''' Code already holds a LIKE pattern. totalRecords receives the full match count, and the list
    ''' holds at most one page ordered by code.
    ''' </summary>
    Public Function FindLocalisationEtendueByCode(ByVal Code As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As SortableBindingList(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.FindLocalisationEtendueByCode

        Dim selectCommand As SqlCommand = Nothing
        Dim selectCountCommand As SqlCommand = Nothing
        Dim readerEventuelClient As SqlDataReader = Nothing
        Dim liste As New SortableBindingList(Of LocalisationEtendue)

        Try
            ''obtenir d'abord le nb total
            selectCountCommand = New SqlCommand()
            ' This path builds the SqlCommand directly instead of going through
            ' MyTableConfiguration.Handler, so it needs DataSourceConnection to succeed.
            selectCountCommand.Connection = DataSourceConnection
            selectCountCommand.CommandType = CommandType.Text
            Me.Session.BindToTransaction(selectCountCommand)
            ' lower() on the column together with ToLower() on the argument makes the match
            ' case-insensitive whatever the column's collation.
            selectCountCommand.CommandText = selectCountClause & " where lower(L.Code) like @Code AND L.IDCONVENTION = @IdConvention "

            MssqlCommun.AddParamToCommand(selectCountCommand, "IdConvention", SqlDbType.BigInt, idConvention)
            ' Without % or _ the text becomes a prefix pattern: AB1 becomes ab1% and matches ab10
            ' or ab1-x. If the caller already put a wildcard in, the lowered text is used as is,
            ' so a_1 matches ab1. A Nothing Code throws here and surfaces as DALException.
            If (Code.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                MssqlCommun.AddParamToCommand(selectCountCommand, "Code", SqlDbType.NVarChar, Code.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(selectCountCommand, "Code", SqlDbType.NVarChar, Code.ToLower())
            End If

            ' totalRecords is assigned before the early return, so callers still receive 0 along
            ' with the empty list.
            totalRecords = CType(selectCountCommand.ExecuteScalar(), Integer)
            If (totalRecords <= 0) Then
                Return liste
            End If

            selectCommand = New SqlCommand()
            selectCommand.Connection = DataSourceConnection
            selectCommand.CommandType = CommandType.Text
            Me.Session.BindToTransaction(selectCommand)
            ' Same filter and parameters as the count query, so page positions agree with
            ' totalRecords. ORDER BY fixes the sequence that the row index j counts through.
            selectCommand.CommandText = selectClause & " where lower(L.Code) like @Code AND L.IDCONVENTION = @IdConvention order by L.Code asc"
            MssqlCommun.AddParamToCommand(selectCommand, "IdConvention", SqlDbType.BigInt, idConvention)
            If (Code.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                MssqlCommun.AddParamToCommand(selectCommand, "Code", SqlDbType.NVarChar, Code.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(selectCommand, "Code", SqlDbType.NVarChar, Code.ToLower())
            End If

            readerEventuelClient = selectCommand.ExecuteReader()
            Dim j As Integer = 0
            ' Paging is done on the client. For pageSize 20 and pageIndex 2, startIndex is 40 and
            ' endIndex is 59: rows 0 to 39 are read and skipped, rows 40 to 59 are added, and
            ' reading stops once j reaches 60. A pageIndex past the last page reads every row and
            ' returns an empty list.
            Dim startIndex As Integer = pageSize * pageIndex
            Dim endIndex As Integer = startIndex + (pageSize - 1)
            While (readerEventuelClient.Read())
                If (j >= startIndex) Then
                    Dim loc As LocalisationEtendue = CreateLocalisationEtendueFromDataReader(readerEventuelClient)
                    liste.Add(loc)
                End If
                j += 1
                ' Cancel before leaving the loop asks the server to stop sending the remaining
                ' rows, so closing the reader does not have to drain them.
                If (j > endIndex) Then
                    selectCommand.Cancel()
                    Exit While
                End If
            End While

        Catch ex As Exception
            ' Any failure, including a Nothing Code or a connection that is not a SqlConnection,
            ' is logged and rethrown as DALException with the original message.
            m_logger.[Error](ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            ' The early return for zero matches also passes through this Finally; selectCommand is
            ' still Nothing in that case and is skipped.
            If (Not selectCommand Is Nothing) Then
                selectCommand.Dispose()
            End If

            If (Not selectCountCommand Is Nothing) Then
                selectCountCommand.Dispose()
            End If

            If (Not readerEventuelClient Is Nothing AndAlso Not readerEventuelClient.IsClosed) Then
                readerEventuelClient.Close()
            End If
        End Try

        Return liste
    End Function

    ''' <summary>
    ''' Description counterpart of FindLocalisationEtendueByCode, with the same prefix-or-pattern
    ''' rule, count-then-page flow and client-side paging; matches are ordered by description.
    ''' </summary>
    Public Function FindLocalisationEtendueByDescription(ByVal Description As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As SortableBindingList(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.FindLocalisationEtendueByDescription
        Dim selectCommand As SqlCommand = Nothing
        Dim selectCountCommand As SqlCommand = Nothing
        Dim readerEventuelClient As SqlDataReader = Nothing
        Dim liste As New SortableBindingList(Of LocalisationEtendue)

        Try
            ''obtenir d'abord le nb total
            selectCountCommand = New SqlCommand()
            selectCountCommand.Connection = DataSourceConnection
            selectCountCommand.CommandType = CommandType.Text
            Me.Session.BindToTransaction(selectCountCommand)
            ' Rows with a NULL description never satisfy LIKE, so they are left out of both the
            ' count and the page.
            selectCountCommand.CommandText = selectCountClause & " where lower(L.Description) like @Description AND L.IDCONVENTION = @IdConvention "

            MssqlCommun.AddParamToCommand(selectCountCommand, "IdConvention", SqlDbType.BigInt, idConvention)
            If (Description.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                MssqlCommun.AddParamToCommand(selectCountCommand, "Description", SqlDbType.NVarChar, Description.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(selectCountCommand, "Description", SqlDbType.NVarChar, Description.ToLower())
            End If

            totalRecords = CType(selectCountCommand.ExecuteScalar(), Integer)
            If (totalRecords <= 0) Then
                Return liste
            End If

            selectCommand = New SqlCommand()
            selectCommand.Connection = DataSourceConnection
            selectCommand.CommandType = CommandType.Text
            Me.Session.BindToTransaction(selectCommand)
            selectCommand.CommandText = selectClause & " where lower(L.Description) like @Description AND L.IDCONVENTION = @IdConvention order by description asc"
            MssqlCommun.AddParamToCommand(selectCommand, "IdConvention", SqlDbType.BigInt, idConvention)
            If (Description.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                MssqlCommun.AddParamToCommand(selectCommand, "Description", SqlDbType.NVarChar, Description.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(selectCommand, "Description", SqlDbType.NVarChar, Description.ToLower())
            End If

            readerEventuelClient = selectCommand.ExecuteReader()
            Dim j As Integer = 0
            Dim startIndex As Integer = pageSize * pageIndex
            Dim endIndex As Integer = startIndex + (pageSize - 1)
            While (readerEventuelClient.Read())
                If (j >= startIndex) Then
                    Dim loc As LocalisationEtendue = CreateLocalisationEtendueFromDataReader(readerEventuelClient)
                    liste.Add(loc)
                End If
                j += 1
                If (j > endIndex) Then
                    selectCommand.Cancel()
                    Exit While
                End If
            End While

        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (Not selectCommand Is Nothing) Then
                selectCommand.Dispose()
            End If

            If (Not selectCountCommand Is Nothing) Then
                selectCountCommand.Dispose()
            End If

            If (Not readerEventuelClient Is Nothing AndAlso Not readerEventuelClient.IsClosed) Then
                readerEventuelClient.Close()
            End If
        End Try

        Return liste
    End Function

    ''' <summary>
    ''' Pages through locations by occupancy. Unlike the other searches it has no early return, so
    ''' the row query runs even when totalRecords is 0 and then simply yields no rows.
    ''' </summary>
    Public Function FindLocalisationEtendueByEtat(ByVal Etat As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As SortableBindingList(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.FindLocalisationEtendueByEtat
        Dim selectCommand As SqlCommand = Nothing
        Dim selectCountCommand As SqlCommand = Nothing
        Dim readerEventuelClient As SqlDataReader = Nothing
        Dim liste As New SortableBindingList(Of LocalisationEtendue)
        ' The state goes into fixed SQL text instead of a parameter. Etat = "0" selects locations
        ' with no container (= 0), and any other string, including Nothing or "1", selects
        ' occupied ones (> 0). Etat itself never reaches the SQL.
        Dim whereEtat As String = " where L.IDCONVENTION = @IdConvention and (SELECT COUNT(*) FROM SYGID_CONTENANT C WHERE C.IDLOCALISATIONETENDUE = L.IDLOCALISATIONETENDUE)" & If(Etat = "0", "= 0", "> 0")

        Try
            ''obtenir d'abord le nb total
            selectCountCommand = New SqlCommand()
            selectCountCommand.Connection = DataSourceConnection
            selectCountCommand.CommandType = CommandType.Text
            Me.Session.BindToTransaction(selectCountCommand)
            selectCountCommand.CommandText = selectCountClause & whereEtat
            MssqlCommun.AddParamToCommand(selectCountCommand, "IdConvention", SqlDbType.BigInt, idConvention)
            ' No filter text is bound besides IdConvention, so the count and the page query stay
            ' in step through the shared whereEtat string.
            totalRecords = CType(selectCountCommand.ExecuteScalar(), Integer)

            selectCommand = New SqlCommand()
            selectCommand.Connection = DataSourceConnection
            selectCommand.CommandType = CommandType.Text
            Me.Session.BindToTransaction(selectCommand)
            selectCommand.CommandText = selectClause & whereEtat & " order by L.Code asc"
            MssqlCommun.AddParamToCommand(selectCommand, "IdConvention", SqlDbType.BigInt, idConvention)
            readerEventuelClient = selectCommand.ExecuteReader()
            Dim j As Integer = 0
            Dim startIndex As Integer = pageSize * pageIndex
            Dim endIndex As Integer = startIndex + (pageSize - 1)
            While (readerEventuelClient.Read())
                If (j >= startIndex) Then
                    Dim loc As LocalisationEtendue = CreateLocalisationEtendueFromDataReader(readerEventuelClient)
                    liste.Add(loc)
                End If
                j += 1
                If (j > endIndex) Then
                    selectCommand.Cancel()
                    Exit While
                End If
            End While

        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (Not selectCommand Is Nothing) Then
                selectCommand.Dispose()
            End If

            If (Not selectCountCommand Is Nothing) Then
                selectCountCommand.Dispose()
            End If

            If (Not readerEventuelClient Is Nothing AndAlso Not readerEventuelClient.IsClosed) Then
                readerEventuelClient.Close()
            End If
        End Try

        Return liste
    End Function

    ''' <summary>
    ''' Depot counterpart of the code search, matched on the joined D.Code. Locations without a
    ''' depot have a NULL D.Code and are never returned; results are ordered by location code.
    ''' </summary>
    Public Function FindLocalisationEtendueByDepot(ByVal Depot As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idconvention As Long) As SortableBindingList(Of LocalisationEtendue) Implements ILocalisationEtendueDAL.FindLocalisationEtendueByDepot
        Dim selectCommand As SqlCommand = Nothing
        Dim selectCountCommand As SqlCommand = Nothing
        Dim readerEventuelClient As SqlDataReader = Nothing
        Dim liste As New SortableBindingList(Of LocalisationEtendue)

        Try
            ''obtenir d'abord le nb total
            selectCountCommand = New SqlCommand()
            selectCountCommand.Connection = DataSourceConnection
            selectCountCommand.CommandType = CommandType.Text
            Me.Session.BindToTransaction(selectCountCommand)
            ' The same prefix rule applies to Depot: 'dep' becomes dep% and matches every depot
            ' code that starts with dep.
            selectCountCommand.CommandText = selectCountClause & " where lower(D.Code) like @Depot AND L.IDCONVENTION = @IdConvention "

            MssqlCommun.AddParamToCommand(selectCountCommand, "IdConvention", SqlDbType.BigInt, idconvention)
            If (Depot.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                MssqlCommun.AddParamToCommand(selectCountCommand, "Depot", SqlDbType.NVarChar, Depot.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(selectCountCommand, "Depot", SqlDbType.NVarChar, Depot.ToLower())
            End If

            totalRecords = CType(selectCountCommand.ExecuteScalar(), Integer)
            If (totalRecords <= 0) Then
                Return liste
            End If

            selectCommand = New SqlCommand()
            selectCommand.Connection = DataSourceConnection
            selectCommand.CommandType = CommandType.Text
            Me.Session.BindToTransaction(selectCommand)
            selectCommand.CommandText = selectClause & " where lower(D.Code) like @Depot AND L.IDCONVENTION = @IdConvention order by L.Code asc"
            MssqlCommun.AddParamToCommand(selectCommand, "IdConvention", SqlDbType.BigInt, idconvention)
            If (Depot.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                MssqlCommun.AddParamToCommand(selectCommand, "Depot", SqlDbType.NVarChar, Depot.ToLower() & "%")
            Else
                MssqlCommun.AddParamToCommand(selectCommand, "Depot", SqlDbType.NVarChar, Depot.ToLower())
            End If

            readerEventuelClient = selectCommand.ExecuteReader()
            Dim j As Integer = 0
            Dim startIndex As Integer = pageSize * pageIndex
            Dim endIndex As Integer = startIndex + (pageSize - 1)
            While (readerEventuelClient.Read())
                If (j >= startIndex) Then
                    Dim loc As LocalisationEtendue = CreateLocalisationEtendueFromDataReader(readerEventuelClient)
                    liste.Add(loc)
                End If
                j += 1
                If (j > endIndex) Then
                    selectCommand.Cancel()
                    Exit While
                End If
            End While

        Catch ex As Exception
            m_logger.[Error](ex.Message, ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If (Not selectCommand Is Nothing) Then
                selectCommand.Dispose()
            End If

            If (Not selectCountCommand Is Nothing) Then
                selectCountCommand.Dispose()
            End If

            If (Not readerEventuelClient Is Nothing AndAlso Not readerEventuelClient.IsClosed) Then
                readerEventuelClient.Close()
            End If
        End Try

        Return liste
    End Function
    ''' <summary>
    ''' Private, but callable through ILocalisationEtendueDAL.IsExistLocalisationEtendue. It reports
    ''' whether a row with this code, depot and convention already exists.
    ''' </summary>
    Private Function IsExistLocalisationEtendue(idConvention As Long, codeLocalisation As String, idDepot As Long) As Boolean Implements ILocalisationEtendueDAL.IsExistLocalisationEtendue


        Dim sqlCommand As SqlCommand = Nothing

        Dim number As Long = 0
        Try

            ' Only the stored code is trimmed: a stored ' A1 ' matches the argument 'A1', but the
            ' argument itself is compared as given. Because iddepot is compared with =, a row with
            ' a NULL depot never matches.
            sqlCommand = MssqlCommun.CreateMssqlTextCommand("SELECT COUNT(*) FROM SYGID_LOCALISATIONETENDUE WHERE rtrim(ltrim(code))=@codeLocalisation and iddepot=@idDepot and idconvention=@idConvention", Me.DataSourceConnection)
            Me.Session.BindToTransaction(sqlCommand)
            MssqlCommun.AddParamToCommand(sqlCommand, "codeLocalisation", SqlDbType.VarChar, codeLocalisation)
            MssqlCommun.AddParamToCommand(sqlCommand, "idDepot", SqlDbType.BigInt, idDepot)
            MssqlCommun.AddParamToCommand(sqlCommand, "idConvention", SqlDbType.BigInt, idConvention)

            ' COUNT(*) is never NULL, so number stays 0 only when nothing matches.
            number = CLng(sqlCommand.ExecuteScalar())
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'IsExistLocalisationEtendue' ", ex)
            Throw New DALException("Erreur à l'exécution de la fonction 'IsExistLocalisationEtendue' " & ex.Message, ex)
        Finally
            If Not sqlCommand Is Nothing Then
                sqlCommand.Dispose()
            End If
        End Try

        ' True for one or more matches; several matching rows are not told apart from a single
        ' one.
        Return (number > 0)
    End Function


    ''' <summary>
    ''' Reads a flag column as text, so the column must be readable with GetString. NULL gives
    ''' False, and only the exact string 1 left after EncodeString gives True, compared ordinally
    ''' with no culture or case rules.
    ''' </summary>
    Private Function GetBoolValue(ByVal reader As IDataReader, ByVal index As Integer) As Boolean
        Dim val As String = "0"
        If (Not reader.IsDBNull(index)) Then
            val = BaseDAL.EncodeString(reader.GetString(index))
        End If
        Return (String.CompareOrdinal(val, "1") = 0)
    End Function


End Class
