' Stores and reads a user's absence periods in USER_ABSENCES, one row per period with a start date
' and an end date. Each method builds a text command on the session connection with
' CreateMssqlTextCommand, binds it to whatever transaction the session holds, runs it and disposes
' it in Finally. Rows become UserAbsence objects through one reader-mapping helper. Each failure
' is logged and rethrown as a DALException carrying the method name.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql.MssqlCommun
Imports System.Data.SqlClient

Public Class MssqlUserAbsenceDAL
    Inherits BaseDAL
    Implements IUserAbsenceDAL

    ''' <summary>
    ''' Formatted with the failing method's name, then followed by the inner exception's message.
    ''' </summary>
    Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
    Private Const SQLFETCHUSERABSENCE As String = "SELECT ID, IDUSAGER, DATEDEBUT, DATEFIN FROM USER_ABSENCES"

    Private Shared m_logger As Logger = LoggingManager.GetLogger()

    ''' <summary>
    ''' Casts the session's connection. All three public methods run their commands on it.
    ''' </summary>
    Private ReadOnly Property DataSourceConnection() As SqlConnection
        Get
            Return DirectCast(Session.Connection, SqlConnection)
        End Get
    End Property

#Region " IUserAbsenceDAL "

    Public Sub DeleteAllUserAbsence(IdUsager As System.Int64) Implements IUserAbsenceDAL.DeleteAllUserAbsence
        Dim requete As String = "DELETE FROM USER_ABSENCES "
        Dim clauseHere As String = "IDUSAGER = @IDUSAGER"

        Dim command As SqlCommand = Nothing

        Try
            command = CreateMssqlTextCommand(requete, Me.DataSourceConnection)

            ' This class only binds to the session transaction and never begins, commits or rolls
            ' one back. Grouping several statements is therefore left to the caller.
            Session.BindToTransaction(command)

            AddParamToCommand(command, "IDUSAGER", SqlDbType.BigInt, IdUsager)

            command.CommandText += " WHERE " + clauseHere

            command.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.[Error]("Erreur à l'exécution de la fonction 'DeleteAllUserAbsence'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAllUserAbsence") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns all absences of one user in the order the reader yields them, since there is no
    ''' ORDER BY. The list is empty when the user has none.
    ''' </summary>
    Public Function GetAllUserAbsence(IdUsager As System.Int64) As Commun.SortableBindingList(Of UserAbsence) Implements IUserAbsenceDAL.GetAllUserAbsence
        Dim liste As New Commun.SortableBindingList(Of UserAbsence)
        Dim objUser As UserAbsence
        Dim dr As SqlDataReader = Nothing
        Dim command As SqlCommand = Nothing

        Dim clauseHere As String = String.Empty

        Try
            command = CreateMssqlTextCommand(SQLFETCHUSERABSENCE, Me.DataSourceConnection)
            Session.BindToTransaction(command)

            clauseHere = " IDUSAGER = @IDUSAGER"
            AddParamToCommand(command, "IDUSAGER", SqlDbType.BigInt, IdUsager)

            command.CommandText += " WHERE " + clauseHere

            dr = command.ExecuteReader()

            While dr.Read()
                objUser = CreateUserAbsenceFromDataReader(dr)
                liste.Add(objUser)
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetAllUserAbsence'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetAllUserAbsence") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If

            ' The reader is closed in Finally, after the command is disposed, so it is released
            ' whether the loop finished or threw.
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        End Try
        Return liste
    End Function

    ''' <summary>
    ''' Inserts one period. The generated ID is not read back, so the returned object, which is the
    ''' same instance passed in, keeps whatever Id it already had.
    ''' </summary>
    Public Function SaveUserAbsence(newObject As UserAbsence) As UserAbsence Implements IUserAbsenceDAL.SaveUserAbsence
        Dim command As SqlCommand = Nothing
        Dim requete As String = "INSERT INTO USER_ABSENCES (IDUSAGER, DATEDEBUT, DATEFIN) VALUES (@IDUSAGER, @DATEDEBUT, @DATEFIN)"

        Try
            command = CreateMssqlTextCommand(requete, Me.DataSourceConnection)

            Session.BindToTransaction(command)

            AddParamToCommand(command, "IDUSAGER", SqlDbType.BigInt, newObject.IdUsager)
            AddParamToCommand(command, "DATEDEBUT", SqlDbType.DateTime, newObject.DateDebut)
            AddParamToCommand(command, "DATEFIN", SqlDbType.DateTime, newObject.DateFin)
            command.ExecuteNonQuery()
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'SaveUserAbsence'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "SaveUserAbsence") & ex.Message, ex)
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
        End Try
        Return newObject
    End Function

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Ordinals follow the column order of SQLFETCHUSERABSENCE. There are no IsDBNull checks, so a
    ''' NULL in any column throws, and GetAllUserAbsence surfaces that as a DALException.
    ''' </summary>
    Private Shared Function CreateUserAbsenceFromDataReader(ByRef objReader As SqlDataReader) As UserAbsence
        Dim returnedObject As New UserAbsence

        With objReader
            returnedObject.Id = .GetInt64(0)
            returnedObject.IdUsager = .GetInt64(1)
            returnedObject.DateDebut = .GetDateTime(2)
            returnedObject.DateFin = .GetDateTime(3)
        End With

        Return returnedObject
    End Function

#End Region

End Class
