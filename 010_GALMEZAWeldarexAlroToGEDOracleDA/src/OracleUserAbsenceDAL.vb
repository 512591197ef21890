' Reads, inserts and deletes rows of the USER_ABSENCES table for one user id, over the Oracle
' connection taken from the inherited Session. Each public method builds a text command on that
' connection and passes it to Session.BindToTransaction. It then binds its values as parameters,
' runs the command and disposes it in a Finally block. Any failure inside the Try is logged and
' rethrown as a DALException that carries the method name and the original message, with the
' original exception kept as inner exception. Rows read are turned into UserAbsence objects by
' CreateUserAbsenceFromDataReader, which relies on the column order of SQLFETCHUSERABSENCE.
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

Public Class OracleUserAbsenceDAL

    Inherits Commun.DAL.BaseDAL
    Implements IUserAbsenceDAL

    ''' <summary>
    ''' Format string for every DALException message in this class; {0} receives the failing method
    ''' name, and the original exception message is appended right after it.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "

    ''' <summary>
    ''' Unfiltered base query; GetAllUserAbsence appends its own WHERE clause, and
    ''' CreateUserAbsenceFromDataReader reads these four columns by position in exactly this order.
    ''' </summary>
    Private Const SQLFETCHUSERABSENCE As String = "SELECT ID, IDUSAGER, DATEDEBUT, DATEFIN FROM USER_ABSENCES"
    ''' <summary>
    ''' Loggeur
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

    ''' <summary>
    ''' Obtient l'objet de connexion du fournisseur d'accès spécifique aux SGBD Oracle.
    ''' </summary>
    ''' <returns>Un objet <see cref="OracleConnection" /> qui représente l'objet de connexion.</returns>
    ''' <remarks></remarks>
    Private ReadOnly Property DataSourceConnection() As OracleConnection
        Get
            ' CType throws an InvalidCastException if the session holds a connection that is not
            ' an OracleConnection.
            Return CType(Session.Connection, OracleConnection)
        End Get
    End Property


    ''' <summary>
    ''' Deletes every absence row of the given user and returns no count; a user with no rows simply
    ''' deletes nothing.
    ''' </summary>
    Public Sub DeleteAllUserAbsence(ByVal IdUsager As Long) Implements IUserAbsenceDAL.DeleteAllUserAbsence
        Dim sqlQuery As String = "DELETE FROM USER_ABSENCES "
        Dim selectQuery As String = "IDUSAGER = :IDUSAGER"
        Dim oraCmd As OracleCommand = Nothing

        Try
            oraCmd = OracleCommon.CreateOracleTextCommand(sqlQuery, Me.DataSourceConnection)
            Session.BindToTransaction(oraCmd)
            OracleCommon.AddParamToCommand(oraCmd, "IDUSAGER", OracleDbType.Int64, IdUsager)
            ' The WHERE text is appended after the parameter is added; the parameter only has to
            ' exist before ExecuteNonQuery, so this order does not change the result.
            oraCmd.CommandText += " WHERE " & selectQuery
            oraCmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAllUserAbsence'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteAllUserAbsence") & ex.Message,
                ex)
        Finally
            If oraCmd IsNot Nothing Then
                oraCmd.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the absences of one user as a sortable list; when no row matches, the list is empty
    ''' rather than Nothing.
    ''' </summary>
    Public Function GetAllUserAbsence(ByVal IdUsager As Long) As Commun.SortableBindingList(Of UserAbsence) Implements IUserAbsenceDAL.GetAllUserAbsence
        Dim list As New Commun.SortableBindingList(Of UserAbsence)
        Dim oraReader As OracleDataReader = Nothing
        Dim oraCmd As OracleCommand = Nothing
        Dim whereCommand As String = String.Empty

        Try
            oraCmd = OracleCommon.CreateOracleTextCommand(SQLFETCHUSERABSENCE, Me.DataSourceConnection)
            Session.BindToTransaction(oraCmd)

            whereCommand = " IDUSAGER = :IDUSAGER"
            OracleCommon.AddParamToCommand(oraCmd, "IDUSAGER", OracleDbType.Int64, IdUsager)

            oraCmd.CommandText += " WHERE " & whereCommand
            oraReader = oraCmd.ExecuteReader()

            While oraReader.Read()
                list.Add(CreateUserAbsenceFromDataReader(oraReader))
            End While

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllUserAbsence'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "GetAllUserAbsence") & ex.Message, ex)
        Finally
            ' Both objects are null-checked because either stays Nothing if the Try failed before
            ' it was assigned.
            If oraCmd IsNot Nothing Then
                oraCmd.Dispose()
            End If

            If oraReader IsNot Nothing Then
                ' Always close reader
                If Not oraReader.IsClosed Then
                    oraReader.Close()
                End If
            End If
        End Try

        Return list
    End Function

    ''' <summary>
    ''' Inserts one absence without the ID column and returns the same instance that was passed in;
    ''' nothing is read back from the database, so its Id is left as the caller set it.
    ''' </summary>
    Public Function SaveUserAbsence(ByVal newObject As UserAbsence) As UserAbsence Implements IUserAbsenceDAL.SaveUserAbsence
        Dim sqlQuery As String = "INSERT INTO USER_ABSENCES (IDUSAGER, DATEDEBUT, DATEFIN) VALUES (:IDUSAGER, :DATEDEBUT, :DATEFIN)"
        Dim oraCmd As OracleCommand = Nothing

        Try
            oraCmd = OracleCommon.CreateOracleTextCommand(sqlQuery, Me.DataSourceConnection)
            Session.BindToTransaction(oraCmd)

            OracleCommon.AddParamToCommand(oraCmd, "IDUSAGER", OracleDbType.Int64, newObject.IdUsager)
            OracleCommon.AddParamToCommand(oraCmd, "DATEDEBUT", OracleDbType.Date, newObject.DateDebut)
            OracleCommon.AddParamToCommand(oraCmd, "DATEFIN", OracleDbType.Date, newObject.DateFin)
            oraCmd.ExecuteNonQuery()

        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveUserAbsence'", ex)
            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "SaveUserAbsence") & ex.Message, ex)
        Finally
            If oraCmd IsNot Nothing Then
                oraCmd.Dispose()
            End If
        End Try

        Return newObject
    End Function

    ''' <summary>
    ''' Maps the reader's current row; no column is null-checked, so a NULL in any of the four
    ''' columns makes GetInt64 or GetDateTime throw, and GetAllUserAbsence wraps that in a
    ''' DALException.
    ''' </summary>
    Private Shared Function CreateUserAbsenceFromDataReader(ByRef objReader As OracleDataReader) As UserAbsence
        Dim UserAbsence As New UserAbsence
        With objReader
            UserAbsence.Id = .GetInt64(0)
            UserAbsence.IdUsager = .GetInt64(1)
            UserAbsence.DateDebut = .GetDateTime(2)
            UserAbsence.DateFin = .GetDateTime(3)
        End With
        Return UserAbsence
    End Function

End Class
