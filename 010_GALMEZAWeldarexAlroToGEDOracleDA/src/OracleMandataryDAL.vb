' Reads, inserts and deletes rows of WOFL_MANDATARY through the Oracle connection of the inherited
' Session, binding each command to the session transaction; none of these methods begins, commits
' or rolls back a transaction, so that is left to the caller. GetAllMandatary builds its query
' from the shared SELECT by appending optional joins and then a WHERE clause according to which
' filter arguments are positive, and maps each row with CreateMandataryFromDataReader.
' SaveMandatary and DeleteAllMandatary write through bind parameters, with zero or missing values
' inserted as NULL. Every public method logs a failure and rethrows it as a DALException prefixed
' by ERRORMESSAGE.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client

Public Class OracleMandataryDAL
    Inherits BaseDAL
    Implements IMandataryDAL

#Region "Constants"
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "

    ''' <summary>
    ''' The column order fixes ordinals 0 to 4 in CreateMandataryFromDataReader, and the text has no
    ''' WHERE so GetAllMandatary can append joins first and filters after; those joins rely on the
    ''' alias M.
    ''' </summary>
    Private Const SQLFETCHMANDATARY As String = "SELECT " & _
                                            "M.USERID, " & _
                                            "M.MANDATARYOF, " & _
                                            "M.MANDATARYOFUSERFUNCT, " & _
                                            "M.DATEDEBUT, " & _
                                            "M.DATEFIN " & _
                                        "FROM WOFL_MANDATARY M"

#End Region

#Region "Variables"
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
#End Region

#Region "Member Properties"
    ''' <summary>
    ''' The cast throws if the session connection is not an OracleConnection.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property
#End Region
    ''' <summary>
    ''' A filter argument of zero or less is ignored, and with all three at zero every row is
    ''' returned; for example userId 5, mandataryOf 0, idConvention 7 gives the SELECT, the two
    ''' joins, then WHERE USERID = :USERID AND (U.IDCONVENTION IS NULL OR
    ''' U.IDCONVENTION=:IDCONVENTION).
    ''' </summary>
    Public Function GetAllMandatary(ByVal userId As Long, ByVal mandataryOf As Long, ByVal idConvention As Long) As Commun.SortableBindingList(Of Mandatary) Implements IMandataryDAL.GetAllMandatary
        Dim objReader As OracleDataReader = Nothing
        Dim objCmd As OracleCommand = Nothing

        Dim lListMandatary As New Commun.SortableBindingList(Of Mandatary)
        Dim strWhere As String = String.Empty


        Try
            objCmd = OracleCommon.CreateOracleTextCommand(SQLFETCHMANDATARY, DataSourceConnection)
            Session.BindToTransaction(objCmd)

            ' Parameters are added in the same order as their placeholders in the final text
            ' (USERID, MANDATARYOF, IDCONVENTION), which matters if the command binds by position.
            If userId > 0 Then
                strWhere = " USERID = :USERID"
                OracleCommon.AddParamToCommand(objCmd, "USERID", OracleDbType.Int64, userId)
            End If
            If mandataryOf > 0 Then
                ' The conjunction is added only after an earlier condition, so the clause never
                ' begins with AND.
                If Not String.IsNullOrEmpty(strWhere) Then
                    strWhere = strWhere & " AND "
                End If
                strWhere = strWhere & " MANDATARYOF = :MANDATARYOF"
                OracleCommon.AddParamToCommand(objCmd, "MANDATARYOF", OracleDbType.Int64, mandataryOf)
            End If
            If idConvention > 0 Then
                ' The joins go straight onto CommandText while conditions collect in strWhere, so
                ' the joins always precede the WHERE appended at the end.
                objCmd.CommandText &= " LEFT OUTER JOIN PGDOC_USAGERFONCTIONS UF ON M.MANDATARYOFUSERFUNCT = UF.ID LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE U ON UF.IDUNITEADMINISTRATIVE = U.IDUNITEADMINISTRATIVE "
                If Not String.IsNullOrEmpty(strWhere) Then
                    strWhere = strWhere & " AND "
                End If
                ' Rows with no matching function or unit survive the LEFT OUTER JOINs with NULL
                ' columns and pass through the IS NULL branch.
                strWhere = strWhere & "(U.IDCONVENTION IS NULL OR U.IDCONVENTION=:IDCONVENTION)"
                OracleCommon.AddParamToCommand(objCmd, "IDCONVENTION", OracleDbType.Int64, idConvention)
            End If
            If Not String.IsNullOrEmpty(strWhere) Then
                objCmd.CommandText &= " WHERE " & strWhere
            End If

            objReader = objCmd.ExecuteReader
            While objReader.Read()
                lListMandatary.Add(CreateMandataryFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllMandatary'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAllMandatary") & ex.Message, ex)
        Finally
            If objReader IsNot Nothing Then
                If Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If
            End If

            If objCmd IsNot Nothing Then objCmd.Dispose()
        End Try

        ' Returns an empty list, not Nothing, when no row matches.
        Return lListMandatary
    End Function


    ''' <summary>
    ''' Inserts one row built from newObject and returns that same instance; no generated key is
    ''' read back into it.
    ''' </summary>
    Public Function SaveMandatary(ByVal newObject As Mandatary) As Mandatary Implements IMandataryDAL.SaveMandatary
        Dim strSQL As String = "INSERT INTO WOFL_MANDATARY " & _
                               "(USERID, MANDATARYOF, MANDATARYOFUSERFUNCT, DATEDEBUT , DATEFIN) " & _
                               "VALUES " & _
                               "(:USERID, :MANDATARYOF, :MANDATARYOFUSERFUNCT, :DATEDEBUT, :DATEFIN)"
        Dim objCmd As OracleCommand = Nothing

        Try

            objCmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCmd)

            OracleCommon.AddParamToCommand(objCmd, "USERID", OracleDbType.Int64, newObject.UserId)
            OracleCommon.AddParamToCommand(objCmd, "MANDATARYOF", OracleDbType.Int64, newObject.MandataryOf)
            ' A MandataryOfUserFunction of 0 is written as NULL, and the reader skips that column
            ' when NULL, so 0 stands for no function on both paths.
            If newObject.MandataryOfUserFunction = 0 Then
                OracleCommon.AddParamToCommand(objCmd, "MANDATARYOFUSERFUNCT", OracleDbType.Int64, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(objCmd, "MANDATARYOFUSERFUNCT", OracleDbType.Int64, newObject.MandataryOfUserFunction)
            End If

            ' A DateDebut or DateFin without a value is sent as DBNull.Value, so the column is
            ' written as NULL.
            If Not newObject.DateDebut.HasValue Then
                OracleCommon.AddParamToCommand(objCmd, "DATEDEBUT", OracleDbType.Date, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(objCmd, "DATEDEBUT", OracleDbType.Date, newObject.DateDebut)
            End If
            If Not newObject.DateFin.HasValue Then
                OracleCommon.AddParamToCommand(objCmd, "DATEFIN", OracleDbType.Date, DBNull.Value)
            Else
                OracleCommon.AddParamToCommand(objCmd, "DATEFIN", OracleDbType.Date, newObject.DateFin)
            End If

            objCmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveMandatary'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveMandatary") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then objCmd.Dispose()
        End Try

        Return newObject
    End Function

    ''' <summary>
    ''' deleteAllMandatariesOf picks the column compared with userId, False using USERID and True
    ''' using MANDATARYOF, with the single :USERID parameter serving both; since a condition is
    ''' always present, the WHERE is never empty. For example userId 5, True, idConvention 0 gives
    ''' DELETE FROM WOFL_MANDATARY WHERE MANDATARYOF = :USERID.
    ''' </summary>
    Public Sub DeleteAllMandatary(ByVal userId As Long, ByVal idConvention As Long, ByVal deleteAllMandatariesOf As Boolean) Implements IMandataryDAL.DeleteAllMandatary
        Dim strSQL As String = "DELETE FROM WOFL_MANDATARY "
        Dim strCriteria As String
        Dim objCmd As OracleCommand = Nothing

        Try
            objCmd = OracleCommon.CreateOracleTextCommand(strSQL, DataSourceConnection)
            Session.BindToTransaction(objCmd)

            If Not deleteAllMandatariesOf Then
                strCriteria = "USERID = :USERID"
            Else
                strCriteria = "MANDATARYOF = :USERID"
            End If
            OracleCommon.AddParamToCommand(objCmd, "USERID", OracleDbType.Int64, userId)

            ' With a positive idConvention the delete is further limited to IDMANDATARY values
            ' returned by a subquery over the same joins and convention test that GetAllMandatary
            ' uses.
            If idConvention > 0 Then
                strCriteria &= " AND IDMANDATARY IN (SELECT M.IDMANDATARY FROM WOFL_MANDATARY M LEFT OUTER JOIN PGDOC_USAGERFONCTIONS UF ON M.MANDATARYOFUSERFUNCT = UF.ID LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE U ON UF.IDUNITEADMINISTRATIVE = U.IDUNITEADMINISTRATIVE WHERE U.IDCONVENTION IS NULL OR U.IDCONVENTION=:IDCONVENTION)"
                OracleCommon.AddParamToCommand(objCmd, "IDCONVENTION", OracleDbType.Int64, idConvention)
            End If
            objCmd.CommandText &= " WHERE " & strCriteria

            objCmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllMandatary'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteAllMandatary") & ex.Message, ex)
        Finally
            If objCmd IsNot Nothing Then objCmd.Dispose()
        End Try
    End Sub
#Region "Methods Privates"
    ''' <summary>
    ''' Shared because it touches only the reader; USERID and MANDATARYOF are read with no DBNull
    ''' check, and the three optional columns leave their properties unset when NULL.
    ''' </summary>
    Private Shared Function CreateMandataryFromDataReader(ByRef objReader As OracleDataReader) As Mandatary
        Dim newMandatary As New Mandatary

        With objReader
            newMandatary.UserId = .GetInt64(0)
            newMandatary.MandataryOf = .GetInt64(1)
            If Not .IsDBNull(2) Then newMandatary.MandataryOfUserFunction = .GetInt64(2)
            If Not .IsDBNull(3) Then newMandatary.DateDebut = .GetDateTime(3)
            If Not .IsDBNull(4) Then newMandatary.DateFin = .GetDateTime(4)
        End With

        Return newMandatary
    End Function
#End Region
End Class
