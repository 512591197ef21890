' Reads, inserts and deletes rows of WOFL_MANDATARY on SQL Server, each row linking a user to the
' user they stand in for, with an optional user function and start and end dates. Each public
' method builds a text command on the session's connection and enlists it in the session's current
' transaction; none of them begins, commits or rolls back a transaction itself. Filtering by
' convention joins through PGDOC_USAGERFONCTIONS and SYGID_UNITEADMINISTRATIVE. Any failure is
' logged, then rethrown as a DALException that wraps the original exception.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports System.Data.SqlClient

Public Class MssqlMandataryDAL
    Inherits BaseDAL
    Implements IMandataryDAL

#Region " Constants "

    ''' <summary>
    ''' The {0} placeholder is filled with the failing method's name, and the caught exception's
    ''' message is appended after the colon.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' The column order here fixes the ordinals read in CreateMandataryFromDataReader. The alias M
    ''' is needed by the joins that GetAllMandatary may append.
    ''' </summary>
    Private Const SQLFETCHMANDATARY As String = "SELECT M.USERID, M.MANDATARYOF, M.MANDATARYOFUSERFUNCT, M.DATEDEBUT, M.DATEFIN FROM WOFL_MANDATARY M"

#End Region

#Region " Private Membres "
    ''' <devdoc>
    '''     <para>
    '''         Logger de l'application.
    '''     </para>
    ''' </devdoc>
    Private Shared m_logger As Logger = LoggingManager.GetLogger()
#End Region

#Region " Private Properties "

    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            ' CType throws InvalidCastException if the session holds a connection that is not a
            ' SqlConnection.
            Return CType(Me.Session.Connection, SqlConnection)
        End Get
    End Property

#End Region
#Region " Public Methods "
    ''' <devdoc>
    '''     <para>
    '''         Retourne une liste de mandatary suivant les parametres UserId, IdMandataryOf 
    '''     </para>
    ''' </devdoc>
    Public Function GetAllMandatary(ByVal userId As Long,
                                    ByVal mandataryOf As Long,
                                    ByVal idConvention As Long) As SortableBindingList(Of Mandatary) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMandataryDAL.GetAllMandatary
        Dim objcol As New SortableBindingList(Of Mandatary)

        Dim objcomd As SqlCommand = Nothing

        Dim objReader As SqlDataReader = Nothing
        ' Holds the WHERE conditions. It stays empty when no filter is positive, and then every
        ' row is returned.
        Dim constraint As String = String.Empty

        Try
            objcomd = MssqlCommun.CreateMssqlTextCommand(SQLFETCHMANDATARY, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objcomd)

            ' A value of zero or less means no filter on that column, so neither the condition nor
            ' the parameter is added.
            If userId > 0 Then
                constraint = " USERID = @USERID"
                MssqlCommun.AddParamToCommand(objcomd, "USERID", SqlDbType.BigInt, userId)
            End If

            If mandataryOf > 0 Then
                ' AND is added only when an earlier condition exists, so the filters can be
                ' combined in any mix.
                If Not String.IsNullOrEmpty(constraint) Then constraint &= " AND "
                constraint &= " MANDATARYOF = @MANDATARYOF"
                MssqlCommun.AddParamToCommand(objcomd, "MANDATARYOF", SqlDbType.BigInt, mandataryOf)
            End If

            If idConvention > 0 Then
                ' The joins go into CommandText before the WHERE clause is appended below. The
                ' WHERE clause must therefore stay the last thing added.
                objcomd.CommandText &= " LEFT OUTER JOIN PGDOC_USAGERFONCTIONS UF ON M.MANDATARYOFUSERFUNCT = UF.ID " _
                                    & "LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE U ON UF.IDUNITEADMINISTRATIVE = U.IDUNITEADMINISTRATIVE "
                If Not String.IsNullOrEmpty(constraint) Then constraint &= " AND "
                ' Because the joins are outer, a row with no user function, or a function with no
                ' unit, has a NULL U.IDCONVENTION and is kept. For example, userId=5,
                ' mandataryOf=0 and idConvention=3 give "... M LEFT OUTER JOIN ... WHERE USERID =
                ' @USERID AND (U.IDCONVENTION IS NULL OR U.IDCONVENTION=@IDCONVENTION)".
                constraint &= "(U.IDCONVENTION IS NULL OR U.IDCONVENTION=@IDCONVENTION)"
                MssqlCommun.AddParamToCommand(objcomd, "IDCONVENTION", SqlDbType.BigInt, idConvention)
            End If

            If Not String.IsNullOrEmpty(constraint) Then
                objcomd.CommandText &= " WHERE " & constraint
            End If

            objReader = objcomd.ExecuteReader()

            While objReader.Read
                objcol.Add(CreateMandataryFromDataReader(objReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllMandatary'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllMandatary") + ex.Message, ex)
        Finally
            If Not objcomd Is Nothing Then
                objcomd.Dispose()
            End If

            ' The reader is closed only if it was opened and is still open, so a failure before
            ' ExecuteReader skips this step.
            If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                objReader.Close()
            End If
        End Try
        Return objcol
    End Function

    ''' <devdoc>
    '''     <para>
    '''         Sauvegarde le transfert vers la DAL de la mandatary passée en parametre.
    '''     </para>
    ''' </devdoc>
    Public Function SaveMandatary(ByVal newObject As Mandatary) As Mandatary Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMandataryDAL.SaveMandatary
        Dim sqlStatement As String = _
            "INSERT INTO WOFL_MANDATARY (USERID, MANDATARYOF, MANDATARYOFUSERFUNCT, DATEDEBUT , DATEFIN) " & _
            "VALUES (@USERID, @MANDATARYOF, @MANDATARYOFUSERFUNCT, @DATEDEBUT, @DATEFIN)"

        Dim objcomd As SqlCommand = Nothing

        Try
            objcomd = MssqlCommun.CreateMssqlTextCommand(sqlStatement, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objcomd)

            MssqlCommun.AddParamToCommand(objcomd, "USERID", SqlDbType.BigInt, newObject.UserId)
            MssqlCommun.AddParamToCommand(objcomd, "MANDATARYOF", SqlDbType.BigInt, newObject.MandataryOf)
            ' A user function of 0 is stored as NULL rather than as id 0.
            If newObject.MandataryOfUserFunction = 0 Then
                MssqlCommun.AddParamToCommand(objcomd, "MANDATARYOFUSERFUNCT", SqlDbType.BigInt, DBNull.Value)
            Else
                MssqlCommun.AddParamToCommand(objcomd, "MANDATARYOFUSERFUNCT", SqlDbType.BigInt, newObject.MandataryOfUserFunction)
            End If
            ' Dates without a value are written as NULL. CreateMandataryFromDataReader then leaves
            ' them unset when the row is read back.
            If Not newObject.DateDebut.HasValue Then
                MssqlCommun.AddParamToCommand(objcomd, "DATEDEBUT", SqlDbType.DateTime, DBNull.Value)
            Else
                MssqlCommun.AddParamToCommand(objcomd, "DATEDEBUT", SqlDbType.DateTime, newObject.DateDebut)
            End If
            If Not newObject.DateFin.HasValue Then
                MssqlCommun.AddParamToCommand(objcomd, "DATEFIN", SqlDbType.DateTime, DBNull.Value)
            Else
                MssqlCommun.AddParamToCommand(objcomd, "DATEFIN", SqlDbType.DateTime, newObject.DateFin)
            End If

            objcomd.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveMandatary'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveMandatary") + ex.Message, ex)
        Finally
            If Not objcomd Is Nothing Then
                objcomd.Dispose()
            End If
        End Try
        ' The same instance is returned as passed in. Nothing generated by the insert is read back
        ' into it.
        Return newObject
    End Function

    ''' <devdoc>
    '''     <para>
    '''         Supprime tous les mandataries d'un User donné
    '''     </para>
    ''' </devdoc>
    Public Sub DeleteAllMandatary(ByVal userId As Long, ByVal idConvention As Long, deleteAllMandatariesOf As Boolean) Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IMandataryDAL.DeleteAllMandatary
        Dim sqlStatement As String = "DELETE FROM WOFL_MANDATARY "
        Dim where As String
        Dim objcomd As SqlCommand = Nothing

        Try
            objcomd = MssqlCommun.CreateMssqlTextCommand(sqlStatement, Me.DataSourceConnection)
            Me.Session.BindToTransaction(objcomd)

            ' The flag picks which column is matched against the user id. False deletes the rows
            ' where the user is the mandatary; true deletes the rows where others act for that
            ' user. Both cases share the @USERID parameter.
            If Not deleteAllMandatariesOf Then
                where = "USERID = @USERID"
            Else
                where = "MANDATARYOF = @USERID"
            End If
            MssqlCommun.AddParamToCommand(objcomd, "USERID", SqlDbType.BigInt, userId)

            ' The convention limit works through a subquery on IDMANDATARY, so the delete itself
            ' needs no joins. Rows whose unit has no convention are also deleted.
            If idConvention > 0 Then
                where &= " AND IDMANDATARY IN (SELECT M.IDMANDATARY FROM WOFL_MANDATARY M LEFT OUTER JOIN PGDOC_USAGERFONCTIONS UF " _
                                & "ON M.MANDATARYOFUSERFUNCT = UF.ID LEFT OUTER JOIN SYGID_UNITEADMINISTRATIVE U " _
                                & "ON UF.IDUNITEADMINISTRATIVE = U.IDUNITEADMINISTRATIVE WHERE U.IDCONVENTION IS NULL OR U.IDCONVENTION=@IDCONVENTION)"
                MssqlCommun.AddParamToCommand(objcomd, "IDCONVENTION", SqlDbType.BigInt, idConvention)
            End If
            ' A WHERE clause is always present, because one of the two user conditions is always
            ' set.
            objcomd.CommandText &= " WHERE " & where

            objcomd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllMandatary'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllMandatary") + ex.Message, ex)
        Finally
            If Not objcomd Is Nothing Then
                objcomd.Dispose()
            End If
        End Try
    End Sub

    ''' <devdoc>
    '''     <para>
    '''         Renvoi une instance de Mandatary à partir d'un objet SqlDataReader
    '''     </para>
    '''     <param name="objReader">objet SqlDataReader contenant les informations à transformer en un objet Mandatary</param>
    ''' </devdoc>
    Private Shared Function CreateMandataryFromDataReader(ByRef objReader As SqlDataReader) As Mandatary
        Dim newobject As New Mandatary

        With objReader
            ' The first two columns are read without a NULL check, so a NULL USERID or MANDATARYOF
            ' makes GetInt64 throw. Columns 2 to 4 are left unset when NULL.
            newobject.UserId = .GetInt64(0)
            newobject.MandataryOf = .GetInt64(1)
            If Not .IsDBNull(2) Then
                newobject.MandataryOfUserFunction = .GetInt64(2)
            End If
            If Not .IsDBNull(3) Then
                newobject.DateDebut = .GetDateTime(3)
            End If

            If Not .IsDBNull(4) Then
                newobject.DateFin = .GetDateTime(4)
            End If
        End With

        Return newobject
    End Function

#End Region

End Class
