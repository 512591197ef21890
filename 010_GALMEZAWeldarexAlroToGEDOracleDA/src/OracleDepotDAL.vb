' Stores and reads depots in the SYGID_DEPOT table of an Oracle database, joined with
' SYGID_EMPLACEMENT to get the emplacement title. Each method creates a command on the session's
' connection and passes it to Session.BindToTransaction. It then runs the command and disposes it
' in a Finally block. Every read maps rows through CreateObject, which depends on the column order
' fixed by selectQuery. The paged Find methods first run a COUNT over the same filtered query to
' fill totalRecords, then read the filtered rows and keep only the requested page. Insert and
' update call Depot methods that set the audit fields before those fields are bound, and insert
' writes the generated idDepot back into the Depot it was given.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports Oracle.DataAccess.Client

Public Class OracleDepotDAL
    Inherits BaseDAL
    Implements IDepotDAL
    ''' <summary>
    ''' Message template used by GetListLocationByIdDepot; {0} takes a command name, and the caught
    ''' exception's message is appended after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
    ''' <summary>
    ''' Shared by every instance, so all depot data access in this class logs through one logger.
    ''' </summary>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
    ''' <summary>
    ''' An anonymous PL/SQL block, so that RETURNING can hand the generated idDepot back through the
    ''' :IDRETURN output bind. Commands from CreateCommand bind by position in ODP.NET unless
    ''' BindByName is set, so the placeholders must stay in the order CreerUnDepot adds its
    ''' parameters.
    ''' </summary>
    Private insertQuery As String = " DECLARE IDRETURN NUMBER(16); BEGIN insert into SYGID_DEPOT (Code, Description, IdEmplacement, Idconvention, creele, creepar, modifiele, modifiepar, masquenocontenant, masquelocalisation, generernocontenant) values (:code, :description, :idemplacement, :idconvention, :Creele, :CreePar, :Modifiele, :ModifiePar, :MasqueNoContenant, :MasqueLocalisation, :GenererNoContenant) returning idDepot into :IDRETURN; END; "
    Private deleteQuery As String = "delete SYGID_DEPOT where idDepot  = :iddepot"
    ''' <summary>
    ''' CREELE and CREEPAR are left out, so an update keeps the creation audit values. The
    ''' placeholder order matches the order MettreAJourUnDepot adds its parameters, ending with
    ''' iddepot.
    ''' </summary>
    Private updateQuery As String = "update SYGID_DEPOT set Code=:code, Description=:description, IdEmplacement=:idemplacement, idconvention=:idconvention, MODIFIELE=:Modifiele, MODIFIEPAR=:ModifiePar, MASQUENOCONTENANT=:MasqueNoContenant, MASQUELOCALISATION=:MasqueLocalisation, GENERERNOCONTENANT=:GenererNoContenant where idDepot = :iddepot"
    ''' <summary>
    ''' Base query for every read; it has no WHERE, so callers append their own filter. The LEFT
    ''' OUTER JOIN keeps depots whose IDEMPLACEMENT has no matching emplacement, which gives a null
    ''' NOMEMPLACEMENT. CreateObject reads these columns by ordinal, so reordering or inserting a
    ''' column here means changing CreateObject too.
    ''' </summary>
    Private selectQuery As String = "SELECT U.IDDEPOT, U.CODE AS CODE, U.DESCRIPTION AS DESCRIPTION, U.IDEMPLACEMENT AS IDEMPLACEMENT, E.TITRE AS NOMEMPLACEMENT, U.CREELE, U.CREEPAR, U.MODIFIELE, U.MODIFIEPAR, U.IDCONVENTION, U.MASQUENOCONTENANT, U.MASQUELOCALISATION, U.GENERERNOCONTENANT FROM SYGID_DEPOT U LEFT OUTER JOIN SYGID_EMPLACEMENT E ON U.IDEMPLACEMENT = E.IDEMPLACEMENT"

    ''' <summary>
    ''' Casts the session connection to OracleConnection for the methods that build OracleCommand
    ''' objects directly. CType throws InvalidCastException if the session holds another kind of
    ''' connection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(MyBase.Session.Connection, OracleConnection)
        End Get
    End Property

    ''' <summary>
    ''' Inserts the depot, then writes the identifier the database generated into unite.DepotId, so
    ''' the caller's object is updated in place.
    ''' </summary>
    Public Sub CreerUnDepot(ByVal unite As Depot) Implements IDepotDAL.CreerUnDepot
        ' Command creation goes through MyTableConfiguration.Handler with the operation name, and
        ' so does the execution below.
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf MyBase.Session.Connection.CreateCommand, "CreerUnDepot")
        Session.BindToTransaction(command)
        command.CommandText = insertQuery

        Dim param As IDataParameter = command.CreateParameter
        param.ParameterName = "code"
        param.Value = unite.Code
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "description"
        param.Value = unite.DepotDescription
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "idemplacement"
        ' Depot.Id holds the emplacement identifier; the depot's own key is DepotId.
        param.Value = unite.Id
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "idconvention"
        ' A zero IdConvention is sent as Nothing instead of 0. IIf returns Object, so either value
        ' is boxed.
        param.Value = IIf(unite.IdConvention <> 0, unite.IdConvention, Nothing)
        command.Parameters.Add(param)

        ' Must run before CreerLe, CreerPar, ModifieLe and ModifiePar are read below, because
        ' whatever it leaves on unite is what gets inserted.
        unite.ModifyDateCreeUserProperties()
        param = command.CreateParameter
        param.ParameterName = "Creele"
        param.Value = unite.CreerLe
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "CreePar"
        param.Value = unite.CreerPar
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "Modifiele"
        param.Value = unite.ModifieLe
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "ModifiePar"
        param.Value = unite.ModifiePar
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "MasqueNoContenant"
        param.Value = unite.pdMasqueNoContenant
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "MasqueLocalisation"
        param.Value = unite.pdMasqueLocalisation
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "GenererNoContenant"
        ' Stored as the character '1' or '0'; CreateObject turns it back into a Boolean through
        ' OracleCommon.SetBooleanFromChar.
        param.Value = IIf(unite.IspdGenererNoContenant, "1"c, "0"c)
        command.Parameters.Add(param)

        'RETURN VALUE
        Dim returnParam As New OracleParameter
        ' An OracleParameter is used so that OracleDbType and an output direction can be set. It
        ' is added last so that it lines up with :IDRETURN, the last placeholder.
        returnParam.OracleDbType = OracleDbType.Int64
        returnParam.ParameterName = "IDRETURN"
        returnParam.Direction = ParameterDirection.Output
        command.Parameters.Add(returnParam)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "CreerUnDepot")

            ' The output value is only available after execution. It goes through ToString and
            ' Long.Parse; if the parse throws, DepotId keeps its previous value and the command is
            ' still disposed.
            unite.DepotId = Long.Parse(returnParam.Value.ToString)
        Finally
            ' Only disposal happens here; errors from the execute or the parse still reach the
            ' caller.
            If command IsNot Nothing Then command.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns every depot with no filter; ExecuteSelectCommand runs the command and disposes it.
    ''' </summary>
    Public Function GetListeDepot() As List(Of Depot) Implements IDepotDAL.GetListeDepot
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf MyBase.Session.Connection.CreateCommand, "GetListDepot")
        Session.BindToTransaction(command)
        command.CommandText = selectQuery
        Return ExecuteSelectCommand(command)
    End Function

    ''' <summary>
    ''' Same as GetListeDepot, restricted to one convention; a convention with no depots gives an
    ''' empty list, not Nothing.
    ''' </summary>
    Public Function GetListeDepotPar(ByVal idconvention As Long) As List(Of Depot) Implements IDepotDAL.GetListeDepotPar
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf MyBase.Session.Connection.CreateCommand, "GetListDepot")
        Session.BindToTransaction(command)
        command.CommandText = selectQuery & " WHERE U.IDCONVENTION = :idconv "

        Dim param As IDataParameter = command.CreateParameter
        param.ParameterName = "idconv"
        param.Value = idconvention
        command.Parameters.Add(param)

        Return ExecuteSelectCommand(command)
    End Function

    ''' <summary>
    ''' Filters on the depot's emplacement column and uses the same read path as the other list
    ''' methods.
    ''' </summary>
    Public Function GetDepositListByLocation(ByVal idEmplacement As Long) As List(Of Depot) Implements IDepotDAL.GetDepositListByLocation
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf MyBase.Session.Connection.CreateCommand, "GetListDepot")
        Session.BindToTransaction(command)
        command.CommandText = selectQuery & " WHERE U.IDEMPLACEMENT = :idEmplacement "
        Dim param As IDataParameter = command.CreateParameter
        param.ParameterName = "idEmplacement"
        param.Value = idEmplacement
        command.Parameters.Add(param)
        Return ExecuteSelectCommand(command)
    End Function

    ''' <summary>
    ''' Common reader for the three list methods. It disposes aCommand in every case, so callers
    ''' must not use the command after the call. Any failure is logged and rethrown as the exception
    ''' MyTableConfiguration.GetDALException builds, rather than as the raw provider error.
    ''' </summary>
    Private Function ExecuteSelectCommand(ByVal aCommand As IDbCommand) As List(Of Depot)
        Dim reader As IDataReader = Nothing
        Dim Depots As New List(Of Depot)
        Try
            reader = aCommand.ExecuteReader()
            While reader.Read
                Dim aDepot As Depot = CreateObject(reader)
                Depots.Add(aDepot)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ExecuteSelectCommand'", ex)
            Throw MyTableConfiguration.GetDALException("ExecuteSelectCommand", ex)
        Finally
            If reader IsNot Nothing Then
                ' A reader that is already closed is neither closed nor disposed again.
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            If aCommand IsNot Nothing Then aCommand.Dispose()
        End Try
        ' Reached only when no exception was thrown; an empty result gives an empty list.
        Return Depots
    End Function

    ''' <summary>
    ''' Updates the editable columns of the row whose idDepot equals unite.DepotId. The affected-row
    ''' count is discarded, so an identifier that matches no row passes without any signal here.
    ''' </summary>
    Public Sub MettreAJourUnDepot(ByVal unite As Depot) Implements IDepotDAL.MettreAJourUnDepot
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf MyBase.Session.Connection.CreateCommand, "MettreAJourUnDepot")
        Session.BindToTransaction(command)
        command.CommandText = updateQuery

        Dim param As IDataParameter = command.CreateParameter
        param.ParameterName = "code"
        param.Value = unite.Code
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "description"
        param.Value = unite.DepotDescription
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "idemplacement"
        param.Value = unite.Id
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "idconvention"
        param.Value = IIf(unite.IdConvention <> 0, unite.IdConvention, Nothing)
        command.Parameters.Add(param)

        ' Called before ModifieLe and ModifiePar are read, so whatever it sets on unite is what
        ' gets written; the creation fields are not part of updateQuery.
        unite.ModifyDateModifUserProperties()
        param = command.CreateParameter
        param.ParameterName = "Modifiele"
        param.Value = unite.ModifieLe
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "ModifiePar"
        param.Value = unite.ModifiePar
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "MasqueNoContenant"
        param.Value = unite.pdMasqueNoContenant
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "MasqueLocalisation"
        param.Value = unite.pdMasqueLocalisation
        command.Parameters.Add(param)

        param = command.CreateParameter
        param.ParameterName = "GenererNoContenant"
        param.Value = IIf(unite.IspdGenererNoContenant, "1"c, "0"c)
        command.Parameters.Add(param)

        ' Added last because iddepot is the last placeholder in updateQuery and binding is by
        ' position.
        param = command.CreateParameter
        param.ParameterName = "iddepot"
        param.Value = unite.DepotId
        command.Parameters.Add(param)

        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "MettreAJourUnDepot")
        Finally
            If command IsNot Nothing Then command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads one depot by identifier, or returns Nothing when no row has that idDepot.
    ''' </summary>
    Public Function ObtenirUnDepot(ByVal id As Long) As Depot Implements IDepotDAL.ObtenirUnDepot
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf MyBase.Session.Connection.CreateCommand, "ObtenirUnDepot")
        Session.BindToTransaction(command)
        command.CommandText = selectQuery & " where IdDepot = :iddepot "

        Dim param As IDataParameter = command.CreateParameter
        param.ParameterName = "iddepot"
        param.Value = id
        command.Parameters.Add(param)

        Dim reader As IDataReader = Nothing
        Dim unDepot As Depot = Nothing
        Try
            ' SingleRow tells the provider that only one row is wanted; only the first row read is
            ' mapped.
            reader = command.ExecuteReader(CommandBehavior.SingleRow)
            If reader.Read Then
                unDepot = CreateObject(reader)
            End If

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'ObtenirUnDepot'", ex)
            Throw MyTableConfiguration.GetDALException("ObtenirUnDepot", ex)
        Finally
            If reader IsNot Nothing Then
                If Not reader.IsClosed Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            If command IsNot Nothing Then command.Dispose()
        End Try

        Return unDepot
    End Function

    ''' <summary>
    ''' Deletes by unite.DepotId alone; no other property of unite is used.
    ''' </summary>
    Public Sub SupprimerUnDepot(ByVal unite As Depot) Implements IDepotDAL.SupprimerUnDepot
        Dim command As IDbCommand = MyTableConfiguration.Handler(Of IDbCommand)(AddressOf MyBase.Session.Connection.CreateCommand, "SupprimerUnDepot")
        Session.BindToTransaction(command)
        command.CommandText = deleteQuery
        Dim param As IDataParameter = command.CreateParameter
        param.ParameterName = "iddepot"
        param.Value = unite.DepotId
        command.Parameters.Add(param)
        Try
            MyTableConfiguration.Handler(Of Integer)(AddressOf command.ExecuteNonQuery, "SupprimerUnDepot")
        Finally
            If command IsNot Nothing Then command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Looks in three tables for rows tied to this depot within the convention. ROWNUM = 1 cuts
    ''' each branch of the UNION ALL to one row, so the list has at most three entries, one per
    ''' table with a match. For example, a depot with base locations and containers but no extended
    ''' locations gives two ids, and an empty list means none of the three tables has a row for the
    ''' pair.
    ''' </summary>
    Public Function GetListLocationByIdDepot(ByVal idDepot As Long, ByVal idConvention As Long) As SortableBindingList(Of Double) Implements IDepotDAL.GetListLocationByIdDepot
        Dim col As New SortableBindingList(Of Double)

        ' In the container branch, the convention is taken from the OBJET row joined on
        ' V3.IDCONTENANT = V4.ID, not from the container table itself.
        Dim sqlSelect As String = "SELECT V1.IDLOCALISATIONDEBASE FROM SYGID_LOCALISATIONDEBASE V1 " & _
                            "WHERE (V1.idConvention = :idConvention and V1.iddepot = :idDepot) AND ROWNUM = 1 UNION ALL " & _
                            "SELECT V2.IDLOCALISATIONETENDUE FROM SYGID_LOCALISATIONETENDUE V2 " & _
                            "WHERE (V2.idConvention = :idConvention and V2.iddepot = :idDepot) AND ROWNUM = 1 UNION ALL " & _
                            "SELECT V3.IDCONTENANT FROM SYGID_CONTENANT V3 " & _
                            "INNER JOIN OBJET V4 ON V3.IDCONTENANT = V4.ID " & _
                            "WHERE V4.idconvention = :idConvention AND V3.iddepot = :iddepot AND ROWNUM = 1"

        Dim dataReader As OracleDataReader = Nothing
        Dim command As OracleCommand = Nothing

        Try
            command = New OracleCommand
            command.CommandType = CommandType.Text
            command.Connection = CType(MyBase.Session.Connection, OracleConnection)
            Session.BindToTransaction(command)

            command.CommandText = sqlSelect
            ' With BindByName set, each parameter is added once and serves every occurrence of its
            ' placeholder across the three branches.
            command.BindByName = True

            OracleCommon.AddParamToCommand(command, "idConvention", OracleDbType.Int64, idConvention)
            OracleCommon.AddParamToCommand(command, "idDepot", OracleDbType.Int64, idDepot)

            dataReader = command.ExecuteReader

            While dataReader.Read

                ' Each row's single column is returned as a Double through
                ' CreateIDLocalisationBaseFromDataReader, whichever table the row came from.
                col.Add(CreateIDLocalisationBaseFromDataReader(dataReader))

            End While
        Catch ex As Exception
            m_logger.Error("Erreur à la fonction 'GetListLocationByIdDepot'", ex)
            ' The message formats ERRORMESSAGE with the name ObtenirListeLocalisationsPar and
            ' appends the original message; the original exception stays as the inner exception.
            Throw New DALException(String.Format(ERRORMESSAGE, "ObtenirListeLocalisationsPar") & ex.Message, ex)
        Finally
            If (dataReader IsNot Nothing) AndAlso (Not dataReader.IsClosed) Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If (command IsNot Nothing) Then
                command.Dispose()
            End If
        End Try

        Return col
    End Function

    ''' <summary>
    ''' Paged, case-insensitive search of depots by code within one convention. totalRecords
    ''' receives the full match count, and the returned list holds only the page at pageIndex,
    ''' counted from zero.
    ''' </summary>
    Public Function FindDepotByCode(ByVal Code As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As SortableBindingList(Of Depot) Implements IDepotDAL.FindDepotByCode
        Dim findCommand As OracleCommand = Nothing
        Dim getCountCommand As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing
        Dim col As New SortableBindingList(Of Depot)
        Try
            getCountCommand = New OracleCommand
            getCountCommand.Connection = DataSourceConnection
            Session.BindToTransaction(getCountCommand)
            getCountCommand.CommandType = CommandType.Text
            getCountCommand.BindByName = True
            ' Wraps the same select and filter as the find query below, so totalRecords counts
            ' exactly the rows the page is cut from; both filter clauses must be changed together.
            getCountCommand.CommandText = "SELECT COUNT(*) FROM (" & selectQuery & " where lower(U.Code) like :Code AND U.IDCONVENTION = :IdConvention)"
            OracleCommon.AddParamToCommand(getCountCommand, "IdConvention", OracleDbType.Int64, idConvention)
            ' If the input contains no % or _, a trailing % makes it a prefix search: "AB" becomes
            ' "ab%". If either wildcard is present, the lowered text is used as given, so "a_c"
            ' matches any three-character code that starts with a and ends with c.
            If (Code.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                OracleCommon.AddParamToCommand(getCountCommand, "Code", OracleDbType.Varchar2, Code.ToLower & "%")
            Else
                OracleCommon.AddParamToCommand(getCountCommand, "Code", OracleDbType.Varchar2, Code.ToLower)
            End If
            ' Assigned before the early return, so callers get 0 when nothing matches.
            totalRecords = CInt(getCountCommand.ExecuteScalar)

            ' With no match the second query is never built; findCommand stays Nothing and the
            ' Finally block skips it.
            If (totalRecords <= 0) Then
                Return col
            End If

            findCommand = New OracleCommand
            findCommand.Connection = DataSourceConnection

            Session.BindToTransaction(findCommand)
            findCommand.CommandType = CommandType.Text
            findCommand.BindByName = True

            findCommand.CommandText = selectQuery & " where lower(U.Code) like :Code AND U.IDCONVENTION = :IdConvention order by Code asc"


            OracleCommon.AddParamToCommand(findCommand, "IdConvention", OracleDbType.Int64, idConvention)

            If (Code.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                OracleCommon.AddParamToCommand(findCommand, "Code", OracleDbType.Varchar2, Code.ToLower & "%")
            Else
                OracleCommon.AddParamToCommand(findCommand, "Code", OracleDbType.Varchar2, Code.ToLower)
            End If

            dataReader = findCommand.ExecuteReader
            Dim recordCount As Integer = 0
            ' Page bounds are zero-based row positions. With pageSize 10 and pageIndex 2,
            ' firstIndex is 20 and lastIndex is 29: rows 0 to 19 are read and skipped, and rows 20
            ' to 29 are mapped.
            Dim firstIndex As Integer = pageSize * pageIndex
            Dim lastIndex As Integer = firstIndex + pageSize - 1
            While dataReader.Read
                If (recordCount >= firstIndex) Then
                    Dim aDepot As Depot = CreateObject(dataReader)
                    col.Add(aDepot)
                End If

                recordCount += 1
                ' After row 29 is mapped, recordCount becomes 30, which is past lastIndex, so the
                ' command is cancelled and the remaining rows are not fetched. With pageSize 0,
                ' lastIndex is -1, so the first row is still added before the loop ends.
                If (recordCount > lastIndex) Then
                    findCommand.Cancel()
                    Exit While
                End If
            End While
        Catch objEx As Exception
            m_logger.Error(objEx.Message, objEx)
            ' The DALException carries the original message, with the original exception inside
            ' it.
            Throw New DALException(objEx.Message, objEx)
        Finally
            If (dataReader IsNot Nothing) AndAlso (Not dataReader.IsClosed) Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If (findCommand IsNot Nothing) Then
                findCommand.Dispose()
            End If

            If (getCountCommand IsNot Nothing) Then
                getCountCommand.Dispose()
            End If
        End Try

        Return col
    End Function

    ''' <summary>
    ''' Returns the depot whose lowered code equals the lowered argument within the convention, or
    ''' Nothing. Only the first row is read, so when several rows qualify, order by idDepot desc
    ''' makes the one with the largest idDepot win.
    ''' </summary>
    Public Function FindDepotByCodeExactly(ByVal code As String, ByVal idConvention As Long) As Depot Implements IDepotDAL.FindDepotByCodeExactly
        Dim findCommand As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing
        Dim depot As Depot = Nothing
        Try
            findCommand = New OracleCommand
            findCommand.Connection = DataSourceConnection
            findCommand.CommandType = CommandType.Text
            Session.BindToTransaction(findCommand)
            findCommand.CommandText = selectQuery & " where lower(U.Code) = :code and U.IDCONVENTION = :idconvention order by idDepot desc"

            ' BindByName is not set on this command, so the parameters bind by position: Code must
            ' be added before IdConvention to match the order of :code and :idconvention in the
            ' text.
            OracleCommon.AddParamToCommand(findCommand, "Code", OracleDbType.Varchar2, code.ToLower)

            OracleCommon.AddParamToCommand(findCommand, "IdConvention", OracleDbType.Int64, idConvention)

            dataReader = findCommand.ExecuteReader
            If dataReader.Read Then
                depot = CreateObject(dataReader)
            End If
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'FindDepotByCodeExactly'", ex)
            Throw New DALException(ex.Message, ex)
        Finally
            If findCommand IsNot Nothing Then findCommand.Dispose()
            If (dataReader IsNot Nothing) AndAlso (Not dataReader.IsClosed) Then
                dataReader.Close()
            End If
        End Try
        Return depot
    End Function

    ''' <summary>
    ''' Applies the same counting, wildcard and paging rules as FindDepotByCode to the lowered
    ''' description, with results ordered by description.
    ''' </summary>
    Public Function FindDepotByDescription(ByVal Description As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As SortableBindingList(Of Depot) Implements IDepotDAL.FindDepotByDescription
        Dim findCommand As OracleCommand = Nothing
        Dim getCountCommand As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing
        Dim col As New SortableBindingList(Of Depot)
        Try
            getCountCommand = New OracleCommand
            getCountCommand.Connection = DataSourceConnection
            Session.BindToTransaction(getCountCommand)
            getCountCommand.CommandType = CommandType.Text
            getCountCommand.BindByName = True
            getCountCommand.CommandText = "SELECT COUNT(*) FROM (" & selectQuery & " where lower(U.Description) like :Description AND U.IDCONVENTION = :IdConvention)"
            OracleCommon.AddParamToCommand(getCountCommand, "IdConvention", OracleDbType.Int64, idConvention)
            ' For example, "entrep" becomes "entrep%", which matches descriptions starting with
            ' those letters in any case.
            If (Description.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                OracleCommon.AddParamToCommand(getCountCommand, "Description", OracleDbType.Varchar2, Description.ToLower & "%")
            Else
                OracleCommon.AddParamToCommand(getCountCommand, "Description", OracleDbType.Varchar2, Description.ToLower)
            End If
            totalRecords = CInt(getCountCommand.ExecuteScalar)

            If (totalRecords <= 0) Then
                Return col
            End If

            findCommand = New OracleCommand
            findCommand.Connection = DataSourceConnection
            Session.BindToTransaction(findCommand)
            findCommand.CommandType = CommandType.Text
            findCommand.BindByName = True
            findCommand.CommandText = selectQuery & " where lower(U.Description) like :Description AND U.IDCONVENTION = :IdConvention order by Description asc"
            OracleCommon.AddParamToCommand(findCommand, "IdConvention", OracleDbType.Int64, idConvention)
            If (Description.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                OracleCommon.AddParamToCommand(findCommand, "Description", OracleDbType.Varchar2, Description.ToLower & "%")
            Else
                OracleCommon.AddParamToCommand(findCommand, "Description", OracleDbType.Varchar2, Description.ToLower)
            End If
            dataReader = findCommand.ExecuteReader
            Dim recordCount As Integer = 0
            Dim firstIndex As Integer = pageSize * pageIndex
            Dim lastIndex As Integer = firstIndex + pageSize - 1
            While dataReader.Read
                If (recordCount >= firstIndex) Then
                    Dim aDepot As Depot = CreateObject(dataReader)
                    col.Add(aDepot)
                End If

                recordCount += 1
                If (recordCount > lastIndex) Then
                    findCommand.Cancel()
                    Exit While
                End If
            End While
        Catch objEx As Exception
            m_logger.Error(objEx.Message, objEx)
            Throw New DALException(objEx.Message, objEx)
        Finally
            If (dataReader IsNot Nothing) AndAlso (Not dataReader.IsClosed) Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If (findCommand IsNot Nothing) Then
                findCommand.Dispose()
            End If

            If (getCountCommand IsNot Nothing) Then
                getCountCommand.Dispose()
            End If
        End Try

        Return col

    End Function

    ''' <summary>
    ''' Same paging pattern, but the filter is on the joined emplacement title E.Titre. A depot with
    ''' no matching emplacement has a null title, and a LIKE on null is never true, so such a depot
    ''' never appears here, even for a pattern of "%".
    ''' </summary>
    Public Function FindDepotByEmplacement(ByVal Titre As String, ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal idConvention As Long) As SortableBindingList(Of Depot) Implements IDepotDAL.FindDepotByEmplacement
        Dim findCommand As OracleCommand = Nothing
        Dim getCountCommand As OracleCommand = Nothing
        Dim dataReader As OracleDataReader = Nothing
        Dim col As New SortableBindingList(Of Depot)
        Try
            getCountCommand = New OracleCommand
            getCountCommand.Connection = DataSourceConnection
            Session.BindToTransaction(getCountCommand)
            getCountCommand.CommandType = CommandType.Text
            getCountCommand.BindByName = True
            ' Count and find both filter on E.Titre; keep the two clauses identical so that
            ' totalRecords agrees with the pages.
            getCountCommand.CommandText = "SELECT COUNT(*) FROM (" & selectQuery & " where lower(E.Titre) like :Titre AND U.IDCONVENTION = :IdConvention)"
            OracleCommon.AddParamToCommand(getCountCommand, "IdConvention", OracleDbType.Int64, idConvention)
            If (Titre.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                OracleCommon.AddParamToCommand(getCountCommand, "Titre", OracleDbType.Varchar2, Titre.ToLower & "%")
            Else
                OracleCommon.AddParamToCommand(getCountCommand, "Titre", OracleDbType.Varchar2, Titre.ToLower)
            End If
            totalRecords = CInt(getCountCommand.ExecuteScalar)

            If (totalRecords <= 0) Then
                Return col
            End If

            findCommand = New OracleCommand
            findCommand.Connection = DataSourceConnection
            Session.BindToTransaction(findCommand)
            findCommand.CommandType = CommandType.Text
            findCommand.BindByName = True
            findCommand.CommandText = selectQuery & " where lower(E.Titre) like :Titre AND U.IDCONVENTION = :IdConvention order by Titre asc"
            OracleCommon.AddParamToCommand(findCommand, "IdConvention", OracleDbType.Int64, idConvention)
            If (Titre.IndexOfAny(New Char() {"%"c, "_"c}) = -1) Then
                OracleCommon.AddParamToCommand(findCommand, "Titre", OracleDbType.Varchar2, Titre.ToLower & "%")
            Else
                OracleCommon.AddParamToCommand(findCommand, "Titre", OracleDbType.Varchar2, Titre.ToLower)
            End If
            dataReader = findCommand.ExecuteReader
            Dim recordCount As Integer = 0
            ' The arithmetic is the same as in the other searches: pageSize 25 with pageIndex 0
            ' gives rows 0 to 24.
            Dim firstIndex As Integer = pageSize * pageIndex
            Dim lastIndex As Integer = firstIndex + pageSize - 1
            While dataReader.Read
                If (recordCount >= firstIndex) Then
                    Dim aDepot As Depot = CreateObject(dataReader)
                    col.Add(aDepot)
                End If

                recordCount += 1
                If (recordCount > lastIndex) Then
                    findCommand.Cancel()
                    Exit While
                End If
            End While
        Catch objEx As Exception
            m_logger.Error(objEx.Message, objEx)
            Throw New DALException(objEx.Message, objEx)
        Finally
            If (dataReader IsNot Nothing) AndAlso (Not dataReader.IsClosed) Then
                dataReader.Close()
                dataReader.Dispose()
            End If

            If (findCommand IsNot Nothing) Then
                findCommand.Dispose()
            End If

            If (getCountCommand IsNot Nothing) Then
                getCountCommand.Dispose()
            End If
        End Try

        Return col

    End Function

    ''' <summary>
    ''' Maps one row of selectQuery to a Depot by column ordinal. Columns 0 (IDDEPOT) and 3
    ''' (IDEMPLACEMENT) are read without a DBNull check, so both must be non-null in every row read
    ''' here. For the other nullable columns, a null leaves the Depot property at its default.
    ''' </summary>
    Protected Function CreateObject(ByVal reader As IDataReader) As Depot
        Dim aDepot As New Depot()
        aDepot.DepotId = reader.GetInt64(0)
        With reader
            If Not (.IsDBNull(1)) Then
                ' Every string column passes through BaseDAL.EncodeString before it is stored on
                ' the Depot.
                aDepot.Code = BaseDAL.EncodeString(.GetString(1))
            End If
            If Not (.IsDBNull(2)) Then
                aDepot.DepotDescription = BaseDAL.EncodeString(.GetString(2))
            End If
            ' IDEMPLACEMENT goes into Id, mirroring CreerUnDepot and MettreAJourUnDepot, which
            ' bind Id to :idemplacement.
            aDepot.Id = .GetInt64(3)
            If Not (.IsDBNull(4)) Then
                ' Column 4 is NOMEMPLACEMENT from the outer join; it is null when the depot's
                ' emplacement has no row.
                aDepot.Titre = BaseDAL.EncodeString(.GetString(4))
            End If
            If Not (.IsDBNull(5)) Then
                aDepot.CreerLe = .GetDateTime(5)
            End If
            If Not (.IsDBNull(6)) Then
                aDepot.CreerPar = BaseDAL.EncodeString(.GetString(6))
            End If
            If Not (.IsDBNull(7)) Then
                aDepot.ModifieLe = .GetDateTime(7)
            End If
            If Not (.IsDBNull(8)) Then
                aDepot.ModifiePar = BaseDAL.EncodeString(.GetString(8))
            End If
            If Not (.IsDBNull(9)) Then
                aDepot.IdConvention = .GetInt64(9)
            End If
            If Not (.IsDBNull(10)) Then
                aDepot.pdMasqueNoContenant = BaseDAL.EncodeString(.GetString(10))
            End If
            If Not (.IsDBNull(11)) Then
                aDepot.pdMasqueLocalisation = BaseDAL.EncodeString(.GetString(11))
            End If
            If Not (.IsDBNull(12)) Then
                ' Reverses the '1' or '0' encoding that insert and update write.
                aDepot.IspdGenererNoContenant = OracleCommon.SetBooleanFromChar(BaseDAL.EncodeString(.GetString(12)))
            End If
        End With
        Return aDepot
    End Function

    ''' <summary>
    ''' Reads column 0 as Int64 into a LocalisationDeBase instance and returns it widened to Double;
    ''' the ByRef reader is never reassigned.
    ''' </summary>
    Private Shared Function CreateIDLocalisationBaseFromDataReader(ByRef objReader As OracleDataReader) As Double
        Dim aLocalisation As LocalisationDeBase = New LocalisationDeBase
        With objReader
            aLocalisation.IdDepot = .GetInt64(0)
        End With

        Return aLocalisation.IdDepot
    End Function

End Class
