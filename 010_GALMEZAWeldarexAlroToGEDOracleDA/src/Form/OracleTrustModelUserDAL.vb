' Stores the ordered users attached to a trust model in CSP_TRUSTMODELUSER, one row per user with
' a sort number. The list is never edited row by row: SaveAll deletes all of the model's rows
' through DeleteAll and inserts the given items again through Save. GetAll reads the rows back in
' NUMBERSORT order and fills each item's user name and full name from UserData. Each method binds
' its commands to the session transaction and opens one only when none is active.
' OracleTrustModelDAL builds this class with its own session, so both tables change in a single
' transaction.
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Oracle
Imports GALMEZA.Weldarex.AlroTo.Commun.NewClass
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Facades
Imports Oracle.DataAccess.Client
Imports Oracle.DataAccess.Types

Namespace Form
    Public Class OracleTrustModelUserDAL
        Inherits BaseDAL
        Implements ITrustModelUserDAL


#Region "Declarations"

        Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Oracle data source: "
        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()

        Private Const SQL_DELETE As String = "DELETE FROM CSP_TRUSTMODELUSER WHERE CSP_IDMODEL = :idModel"
        Private Const SQL_INSERT As String = "INSERT INTO CSP_TRUSTMODELUSER (CSP_IDUSER, CSP_IDMODEL, NUMBERSORT) VALUES (:idUser, :idModel, :numberSort)"
        ''' <summary>
        ''' The join to CSP_TRUSTMODEL returns only rows whose model exists. GetAll appends its
        ''' WHERE and ORDER BY clauses to this text.
        ''' </summary>
        Private Const SQL_SELECT As String = "SELECT CSP_TRUSTMODELUSER.CSP_IDMODEL AS IDMODEL, CSP_IDUSER AS IDUSER, NUMBERSORT AS NUMBERSORT from CSP_TRUSTMODELUSER INNER JOIN CSP_TRUSTMODEL ON CSP_TRUSTMODELUSER.CSP_IDMODEL = CSP_TRUSTMODEL.IDMODEL"

#End Region

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sharing the caller's DALSession is what lets these commands run on the caller's
        ''' connection and join its transaction.
        ''' </summary>
        Public Sub New(ByRef objSession As DALSession)
            Me.Session = objSession
        End Sub

        Private ReadOnly Property DataSourceConnection() As OracleConnection
            Get
                Return CType(Session.Connection, OracleConnection)
            End Get
        End Property

        ''' <summary>
        ''' Removes every user row of the model. A model with no rows still returns True.
        ''' </summary>
        Public Function DeleteAll(ByVal idModel As Long) As Boolean Implements ITrustModelUserDAL.DeleteAll

            Dim commitTransaction As Boolean
            Dim objCmd As OracleCommand = Nothing

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                commitTransaction = True
                Session.BeginTransaction()
            End If

            Try

                objCmd = OracleCommon.CreateOracleTextCommand(SQL_DELETE, DataSourceConnection)
                Session.BindToTransaction(objCmd)

                OracleCommon.AddParamToCommand(objCmd, "idModel", OracleDbType.Int64, idModel)

                objCmd.ExecuteNonQuery()

                If commitTransaction Then Session.CommitTransaction()
                Return True

            Catch ex As Exception
                If commitTransaction Then Session.RollbackTransaction()
                m_logger.Error("Erreur à l'exécution de la fonction 'DeleteAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "DeleteAll") & ex.Message, ex)
            Finally
                If Not objCmd Is Nothing Then objCmd.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Always inserts and never updates, so saving the same item twice issues two inserts. This
        ''' is why SaveAll clears the model's rows first.
        ''' </summary>
        Public Function Save(ByVal TrustModelUser As TrustModelUser) As TrustModelUser Implements ITrustModelUserDAL.Save

            Dim commitTransaction As Boolean
            Dim objCmd As OracleCommand = Nothing

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                commitTransaction = True
                Session.BeginTransaction()
            End If

            Try

                With TrustModelUser

                    objCmd = OracleCommon.CreateOracleTextCommand(SQL_INSERT, DataSourceConnection)
                    Session.BindToTransaction(objCmd)

                    OracleCommon.AddParamToCommand(objCmd, "idUser", OracleDbType.Int64, .IdUser)
                    OracleCommon.AddParamToCommand(objCmd, "idModel", OracleDbType.Int64, .IdModel)
                    OracleCommon.AddParamToCommand(objCmd, "numberSort", OracleDbType.Int64, .NumberSort)

                    objCmd.ExecuteNonQuery()

                End With

                If commitTransaction Then Session.CommitTransaction()

            Catch ex As Exception
                If commitTransaction Then Session.RollbackTransaction()
                m_logger.Error("Erreur à l'exécution de la fonction Save'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "Save") & ex.Message, ex)
            Finally
                If Not objCmd Is Nothing Then objCmd.Dispose()
            End Try

            Return TrustModelUser

        End Function


        ''' <summary>
        ''' Expects the reader on a current row. Each row triggers a UserData.GetUser lookup on the
        ''' same session; when that lookup returns Nothing, UserName and CompleteName stay unset
        ''' instead of causing a failure.
        ''' </summary>
        Private Function CreateTrustModelUserFromDataReader(ByRef objReader As OracleDataReader) As TrustModelUser

            Dim objTrustModeluser As New TrustModelUser

            With objReader

                objTrustModeluser.IdModel = .GetInt64(.GetOrdinal("idModel"))
                objTrustModeluser.IdUser = .GetInt64(.GetOrdinal("idUser"))
                objTrustModeluser.NumberSort = .GetInt64(.GetOrdinal("numberSort"))

                'Recupération des informations complémentaires
                'Nom d'utilisateur
                'Nom complet
                Dim user As UserData = UserData.GetUser(Session, String.Empty, objTrustModeluser.IdUser, 0L, False)
                If Not user Is Nothing Then

                    objTrustModeluser.UserName = user.UserName
                    objTrustModeluser.CompleteName = user.Nom

                End If


            End With

            Return objTrustModeluser

        End Function

        Public Function GetAll(ByVal idModel As Long) As SortableBindingList(Of TrustModelUser) Implements ITrustModelUserDAL.GetAll

            Dim list As New SortableBindingList(Of TrustModelUser)
            Dim objReader As OracleDataReader = Nothing
            Dim objCmd As OracleCommand = Nothing
            Dim whereClause As New Text.StringBuilder

            Try

                objCmd = OracleCommon.CreateOracleTextCommand(SQL_SELECT, DataSourceConnection)
                Session.BindToTransaction(objCmd)

                whereClause.Append(" where idModel = :idModel ")
                OracleCommon.AddParamToCommand(objCmd, "idModel", OracleDbType.Int64, idModel)

                If whereClause.Length > 0 Then
                    objCmd.CommandText &= whereClause.ToString()
                End If


                ' The final text is SQL_SELECT, then " where idModel = :idModel ", then " ORDER BY
                ' NumberSort ". Items therefore come back by ascending sort number: rows stored
                ' with 3, 1, 2 return as 1, 2, 3.
                objCmd.CommandText &= " ORDER BY NumberSort "

                objReader = objCmd.ExecuteReader()
                If objReader.HasRows Then
                    Do While objReader.Read()
                        list.Add(CreateTrustModelUserFromDataReader(objReader))
                    Loop
                End If


            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'GetAll'", ex)
                Throw New DALException(String.Format(ERRORMESSAGE, "GetAll") & ex.Message, ex)
            Finally
                If Not objReader Is Nothing AndAlso Not objReader.IsClosed Then
                    objReader.Close()
                    objReader.Dispose()
                End If
                If Not objCmd Is Nothing Then objCmd.Dispose()
            End Try

            Return list

        End Function


        ''' <summary>
        ''' Delete-then-insert, so the stored list becomes exactly the given one. Without a
        ''' transaction on the session, SaveAll opens one, so the delete and the inserts commit or
        ''' roll back together.
        ''' </summary>
        Public Function SaveAll(ByVal list As SortableBindingList(Of TrustModelUser), ByVal idModel As Long) As Boolean Implements ITrustModelUserDAL.SaveAll

            Dim result As Boolean = True
            Dim autoCommitTransaction As Boolean

            If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                autoCommitTransaction = True
                Session.BeginTransaction()
            End If

            Try

                'On supprime toutes anciennes relations associé au profil de confiance
                Me.DeleteAll(idModel)

                ' A Nothing or empty list still runs the delete above, which leaves the model with
                ' no users.
                If Not list Is Nothing Then
                    If list.Count > 0 Then

                        For Each item As TrustModelUser In list

                            ' Overwrites whatever IdModel the item held, so every row is written
                            ' under the target model passed in.
                            item.IdModel = idModel
                            Me.Save(item)

                        Next

                    End If
                End If
                If autoCommitTransaction Then
                    Session.CommitTransaction()
                End If

            Catch ex As Exception
                result = False
                If autoCommitTransaction Then
                    Session.RollbackTransaction()
                End If
                ' Rethrown as is, because DeleteAll and Save have already logged their failures
                ' and wrapped them as DALException. The rollback above happens only if this call
                ' opened the transaction.
                Throw

            End Try

            Return result

        End Function

    End Class
End Namespace
