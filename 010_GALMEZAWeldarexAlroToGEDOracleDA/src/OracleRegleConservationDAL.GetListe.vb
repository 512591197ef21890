' Loads retention rules from Oracle into a RegleConservationList. Both functions build a text
' OracleCommand on the shared DataSourceConnection and pass it to Session.BindToTransaction before
' running it. Each returned row becomes one list item through
' CreateRegleConservationFromDataReader. Any failure is logged, then rethrown as a DALException
' that keeps the original as its inner exception. The reader and command are released in a Finally
' block whether the read succeeds or fails.
Imports System
Imports System.Linq
Imports Commun = GALMEZA.Weldarex.AlroTo.Commun
Imports Oracle.DataAccess.Client
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL

Partial Public Class OracleRegleConservationDAL
    Inherits OracleObjetDAL
    Implements IRegleConservationDAL

    '''<summary>
    ''' Lecture d'une liste de règles de conservation en fonction de l'identifiant d'un récueil ou d'une convention dans une source de données Oracle.
    '''</summary>
    '''<param name="idCriteria">Identifiant du récueil ou de la convention</param>
    '''<param name="criteria">Critère utilisé dans la recherche des règles de conservation</param>
    '''<remarks></remarks>
    Public Function GetListeRegleConservationByCriteria(idCriteria As Long, criteria As RegleConservationList.Critere) As RegleConservationList Implements IRegleConservationDAL.GetListeRegleConservationByCriteria
        Dim regleConservationList As New RegleConservationList
        Dim command As New OracleCommand
        Dim reader As OracleDataReader = Nothing
        command.CommandType = CommandType.Text
        command.Connection = DataSourceConnection
        Session.BindToTransaction(command)
        ' If criteria matches none of the three cases, CommandText stays empty. ExecuteReader then
        ' fails inside the Try, so the caller gets a DALException.
        Select Case criteria
            Case RegleConservationList.Critere.RegleRecueil
                command.CommandText = SQLFETCHREGLE + " WHERE IDREGLERECUEIL = :IdRegleRecueil"
                ' The id is sent as a bound Int64 parameter rather than concatenated into the SQL,
                ' so the statement text is the same for every id.
                OracleCommon.AddParamToCommand(command, "IdRegleRecueil", OracleDbType.Int64, idCriteria)
            Case RegleConservationList.Critere.RecueilConservation
                command.CommandText = SQLFETCHREGLE + " WHERE IDRECUEIL = :IdRecueil"
                OracleCommon.AddParamToCommand(command, "IdRecueil", OracleDbType.Int64, idCriteria)
            Case RegleConservationList.Critere.Convention
                ' For a convention, only rows whose SPECIFIQUE column equals the string '0' are
                ' returned; rows with other values for the same convention are excluded.
                command.CommandText = SQLFETCHREGLE + " WHERE IDCONVENTION = :IdConvention AND SPECIFIQUE = '0'"
                OracleCommon.AddParamToCommand(command, "IdConvention", OracleDbType.Int64, idCriteria)
        End Select
        Try
            reader = command.ExecuteReader()
            ' A query with no matching rows leaves the list empty; the function then returns an
            ' empty list, never Nothing.
            While reader.Read()
                regleConservationList.Add(CreateRegleConservationFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetListeRegleConservationByCriteria'", ex)
            ' The message is ERRORMESSAGE formatted with the function name, followed directly by
            ' the original exception text.
            Throw New DALException(String.Format(ERRORMESSAGE, "GetListeRegleConservationByCriteria") + ex.Message, ex)
        Finally
            ' The reader is still Nothing when ExecuteReader threw, so this test keeps cleanup
            ' from failing and hiding the original error.
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not command Is Nothing Then command.Dispose()
        End Try
        Return regleConservationList
    End Function

    '''<summary>
    ''' Lecture de la liste de règles de conservation sans conventions dans une source de données Oracle.
    '''</summary>
    '''<remarks></remarks>
    Public Function GetListeRegleConservationSansConvention() As RegleConservationList Implements IRegleConservationDAL.GetListeRegleConservationSansConvention
        Dim regleConservationList As New RegleConservationList
        Dim command As New OracleCommand
        Dim reader As OracleDataReader = Nothing
        command.CommandType = CommandType.Text
        command.Connection = DataSourceConnection
        Session.BindToTransaction(command)
        ' No WHERE clause is appended, so every row the base query SQLFETCHREGLE selects is
        ' loaded.
        command.CommandText = SQLFETCHREGLE
        Try
            reader = command.ExecuteReader()
            While reader.Read()
                regleConservationList.Add(CreateRegleConservationFromDataReader(reader))
            End While
        Catch ex As Exception
            m_logger.Error("Erreur à l'exécution de la fonction 'GetRegleConservationListSansConvention'", ex)
            Throw New DALException(String.Format(ERRORMESSAGE, "GetRegleConservationListSansConvention") + ex.Message, ex)
        Finally
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            If Not command Is Nothing Then command.Dispose()
        End Try
        Return regleConservationList
    End Function

End Class
