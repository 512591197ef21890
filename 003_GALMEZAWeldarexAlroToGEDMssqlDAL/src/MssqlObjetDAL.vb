' Maps rows of the SQL Server objet table to GEDObjet instances and back, as the SQL Server
' implementation of IObjetDAL. Reads fill a caller-supplied GEDObjet from one row and, on request,
' attach its retention schedule through the Calendrier DAL obtained from Factory. Writes insert,
' update, send to the recycle bin, restore or physically delete rows. Each write begins a session
' transaction only when none is active and then commits or rolls back only that transaction, so
' writes called from inside another write, such as the parent refresh in
' UpdateContentDatesOfParent, join the outer one. Inserts, updates, recycle-bin moves and restores
' of a child also refresh the content dates on its parent folder, and moves into or out of the
' recycle bin adjust a per-convention deleted-object counter.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.Mssql
Imports System.Data.SqlClient
Imports System.Text
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL

''' <summary>
''' Every command in the class runs on the session's connection and goes through
''' Session.BindToTransaction before it executes, so all reads and writes here share the session's
''' transaction state. Private members ending in _Iface satisfy IObjetDAL by forwarding to the
''' Protected methods.
''' </summary>
Public Class MssqlObjetDAL
       Inherits BaseDAL
       Implements GALMEZA.Weldarex.AlroTo.GED.DAL.IObjetDAL
#Region "Variable globales"

	''' <summary>
	''' Composite message: {0} receives the method name, and each caller appends the caught
	''' exception's Message after the colon, so the text reads like the FetchObjet prefix followed
	''' by the SQL error text.
	''' </summary>
	Private Const ERRORMESSAGE As String = "The following exception has been thrown while attempting to execute the '{0}' command on the Mssql data source: "
	''' <summary>
	''' Shared by every instance of the class; each failure path logs here before rethrowing or
	''' wrapping.
	''' </summary>
	Private Shared m_logger As Logger = LoggingManager.GetLogger()

#End Region

#Region "Constantes SQL"

       ''' <summary>
       ''' The column order is a contract with CreateObjObjectFromDataReader, which reads by ordinal
       ''' from 0 (id) to 26 (jsonStructureTitre); adding or moving a column here means renumbering
       ''' every ordinal there. Callers append their own WHERE clause.
       ''' </summary>
       Private Const SQLFETCHOBJET As String = "SELECT id, idparent, modifiele, creele, titre, description, creepar, modifiepar, type, objetsecuresid," & _
                                               " idConvention, Icone, Supprime, iduniteadministrative, idconfidentiality, confidentialitylevel," & _
                                               " consultele, consultepar, contenuconsultele, contenuconsultepar," & _
                                               " contenumodifiele, contenumodifiepar, marqueur, corbeilleLe, corbeillePar," & _
                                               " modifmarqueurusager, jsonStructureTitre" & _
                                               " FROM objet"

#End Region

#Region "Fonctions d'accès aux données"

	''' <summary>
	''' Renvoi un objet correspondant à l'ID spécifié
	''' </summary>
	''' <param name="objObjet">objet dont on veut charger les informations</param>
	''' <remarks></remarks>
	Protected Sub FetchObjet(ByVal objObjet As GEDObjet)
           ' Loads the row and also the retention schedule; use the two-argument overload with
           ' False to skip the extra Calendrier lookup.
           FetchObjet(objObjet, True)
	End Sub
       ''' <summary>
       ''' Interface entry point; the real work stays in the Protected overload so derived classes
       ''' can call it directly.
       ''' </summary>
       Private Sub FetchObjet_Iface(ByVal objObjet As GEDObjet) Implements IObjetDAL.FetchObjet
           FetchObjet(objObjet)
       End Sub

       ''' <summary>
       ''' Renvoi un objet correspondant à l'ID spécifié
       ''' </summary>
       ''' <param name="objObjet">objet dont on veut charger les informations</param>
       ''' <param name="loadAllInfos">si false, ne charige pas les infos: calendrier de conservation</param>
       ''' <remarks></remarks>
       Protected Sub FetchObjet(ByVal objObjet As GEDObjet, ByVal loadAllInfos As Boolean)
           ' The result is the same instance the caller passed in; fields are filled in place, so
           ' the caller's object is updated rather than replaced.
           Dim objResult As GEDObjet = objObjet, objReader As SqlDataReader = Nothing, cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand(SQLFETCHOBJET & " WHERE id = @dataId", DataSourceConnection)

           ' Binding before execution makes the select run inside the session's current
           ' transaction, if one is open.
           Session.BindToTransaction(cmd)
           MssqlCommun.AddParamToCommand(cmd, "dataId", SqlDbType.BigInt, objObjet.ID)

           Try
               ' SingleRow asks for at most one row; id is the lookup key, so one Read is enough.
               objReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
               If objReader.Read() Then
                   objResult = CreateObjObjectFromDataReader(objReader, objResult)
               Else
                   ' A missing id is reported as an exception rather than by returning a
                   ' half-filled object.
                   Throw New RecordInexistantException("Aucun enregistrement ne correspond à l'objet ID #" & objObjet.ID)
               End If

           Catch ex As RecordInexistantException
               ' Passed through unwrapped and unlogged so callers can tell a missing record from a
               ' database failure; the Finally block still closes the reader and disposes the
               ' command.
               Throw
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'FetchObjet'", ex)
               ' Any other failure, including a NULL in a column the mapper reads without a check,
               ' is logged and wrapped in DALException with the original kept as inner exception.
               Throw New DALException(String.Format(ERRORMESSAGE, "FetchObjet") & ex.Message, ex)
           Finally
               ' Cleanup runs on every path, success or failure; the reader is closed before the
               ' command is disposed.
               If objReader IsNot Nothing AndAlso Not objReader.IsClosed Then
                   objReader.Close()
                   objReader.Dispose()
               End If

               If cmd IsNot Nothing Then
                   cmd.Dispose()
               End If
           End Try

           ' The schedule lookup runs only after the reader is closed, so its extra command on the
           ' same connection does not overlap an open reader. A missing schedule leaves
           ' CalendrierConservation set to Nothing.
           If loadAllInfos Then
               ' Chargement du calendrier de conservation associé
               objResult.CalendrierConservation = fetchCalendrierClassification(objResult.ID)
           End If
       End Sub
       ''' <summary>
       ''' Interface entry for the overload that lets the caller skip the retention schedule.
       ''' </summary>
       Private Sub FetchObjet_Iface(ByVal objObjet As GEDObjet, ByVal loadAllInfos As Boolean) Implements IObjetDAL.FetchObjet
           FetchObjet(objObjet, loadAllInfos)
       End Sub

	''' <summary>
	''' Sauvegarde un nouvel objet
	''' </summary>
	''' <param name="newObjet">objet à sauvegarder</param>
	''' <remarks>Cette procédure peut modifier l'identifiant de l'objet</remarks>
	Protected Sub SaveObjet(ByVal newObjet As GEDObjet)
		' True only when this call opened the transaction; only then does it commit or roll back.
		Dim bInTransaction As Boolean
           ' When the caller already holds a transaction, the insert joins it and leaves commit or
           ' rollback to that caller.
           If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
               bInTransaction = True
               Session.BeginTransaction()
           End If

           Dim cmd As SqlCommand = Nothing, paramID As SqlParameter = Nothing
           cmd = New SqlCommand
           cmd.CommandType = CommandType.Text
           cmd.Connection = DataSourceConnection
           Session.BindToTransaction(cmd)

           ' Supprime is set to 'N' for every new row, and the consultation, content and
           ' recycle-bin columns are not inserted. SET @Id = SCOPE_IDENTITY() returns the identity
           ' generated by this INSERT through the output parameter, unaffected by identities
           ' created in other scopes such as triggers.
           cmd.CommandText = "INSERT INTO objet (idparent, modifiele, creele, titre, description, type, creepar, modifiepar, objetsecuresid," &
                                                   " idConvention, Icone, Supprime, iduniteadministrative, idconfidentiality," &
                                                   " marqueur, modifmarqueurusager, jsonStructureTitre)" &
                                                   " VALUES (@idParent, @Modifiele, @Creele, @Titre, @Description, @Type, @CreerPar," &
                                                   " @ModifierPar, @SID, @idConv, @icone, 'N', @iduniteadministrative," &
                                                   " @idconfidentiality, @marqueur, @modifmarqueurusager, @jsonStructureTitre) SET @Id = SCOPE_IDENTITY()"
		' Called before any date or author parameter is read, so whatever it sets on the object is
		' what the insert stores.
		newObjet.ModifyDateCreeUserProperties()
           ' A Microsoft 365 creation date that has been set (later than DateTime.MinValue)
           ' replaces CreerLe on the object itself, so the caller later sees the stored value;
           ' otherwise CreerLe is kept as is.
           If newObjet.CreatedDateMicrosoft365 > DateTime.MinValue Then
               newObjet.CreerLe = newObjet.CreatedDateMicrosoft365
           End If
           MssqlCommun.AddParamToCommand(cmd, "Creele", SqlDbType.DateTime, newObjet.CreerLe)
		MssqlCommun.AddParamToCommand(cmd, "CreerPar", SqlDbType.VarChar, newObjet.CreerPar)
           ' Same override for the modification date; the resulting ModifieLe is also what the
           ' parent receives as its content-modified date after the insert.
           If newObjet.ModifiedDateMicrosoft365 > DateTime.MinValue Then
               newObjet.ModifieLe = newObjet.ModifiedDateMicrosoft365
           End If
           MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, newObjet.ModifieLe)
		MssqlCommun.AddParamToCommand(cmd, "ModifierPar", SqlDbType.VarChar, newObjet.ModifiePar)
		MssqlCommun.AddParamToCommand(cmd, "idParent", SqlDbType.BigInt, newObjet.IDParent)
		MssqlCommun.AddParamToCommand(cmd, "Titre", SqlDbType.VarChar, newObjet.Titre)
		MssqlCommun.AddParamToCommand(cmd, "Description", SqlDbType.VarChar, newObjet.description)
		' The enum is stored as its integer value.
		MssqlCommun.AddParamToCommand(cmd, "Type", SqlDbType.Int, CType(newObjet.Type, Int32))
		MssqlCommun.AddParamToCommand(cmd, "SID", SqlDbType.NVarChar, newObjet.GetSID)
		MssqlCommun.AddParamToCommand(cmd, "idConv", SqlDbType.BigInt, newObjet.IdConvention)
		' Nothing becomes SQL NULL; a non-null icon number is stored as NVarChar.
		If newObjet.NumeroIcone Is Nothing Then
			MssqlCommun.AddParamToCommand(cmd, "icone", SqlDbType.NVarChar, DBNull.Value)
		Else
			MssqlCommun.AddParamToCommand(cmd, "icone", SqlDbType.NVarChar, newObjet.NumeroIcone)
		End If
		' 0 means no administrative unit and is stored as NULL; CheckDuplicateObject follows the
		' same convention by pairing @idUniteAdmin = 0 with IS NULL.
		If newObjet.IdUniteAdministrative = 0 Then
			MssqlCommun.AddParamToCommand(cmd, "iduniteadministrative", SqlDbType.BigInt, DBNull.Value)
		Else
			MssqlCommun.AddParamToCommand(cmd, "iduniteadministrative", SqlDbType.BigInt, newObjet.IdUniteAdministrative)
		End If
		' -1 means no confidentiality entry and is stored as NULL; 0 and every other value are
		' stored as given.
		If newObjet.IdConfidentiality = -1 Then
			MssqlCommun.AddParamToCommand(cmd, "idconfidentiality", SqlDbType.BigInt, DBNull.Value)
		Else
			MssqlCommun.AddParamToCommand(cmd, "idconfidentiality", SqlDbType.BigInt, newObjet.IdConfidentiality)
		End If
		MssqlCommun.AddParamToCommand(cmd, "marqueur", SqlDbType.Int, newObjet.Marqueur)
		' Both Nothing and the empty string become NULL, so an empty value is never written to
		' this column; jsonStructureTitre below follows the same rule.
		If String.IsNullOrEmpty(newObjet.ModifMarqueurUsager) Then
			MssqlCommun.AddParamToCommand(cmd, "modifmarqueurusager", SqlDbType.NVarChar, DBNull.Value)
		Else
			MssqlCommun.AddParamToCommand(cmd, "modifmarqueurusager", SqlDbType.NVarChar, newObjet.ModifMarqueurUsager)
		End If
		If String.IsNullOrEmpty(newObjet.JsonStructureTitre) Then
			MssqlCommun.AddParamToCommand(cmd, "jsonStructureTitre", SqlDbType.VarChar, DBNull.Value)
		Else
			MssqlCommun.AddParamToCommand(cmd, "jsonStructureTitre", SqlDbType.VarChar, newObjet.JsonStructureTitre)
		End If

		' The output parameter is built directly because only input parameters go through
		' AddParamToCommand; SCOPE_IDENTITY fills it by the time ExecuteNonQuery returns.
		paramID = New SqlParameter("@Id", SqlDbType.BigInt)
		paramID.Direction = ParameterDirection.Output
           cmd.Parameters.Add(paramID)

           Try
               cmd.ExecuteNonQuery()
			' The new id is held locally and not yet copied to newObjet, so the object keeps its
			' old ID if the parent refresh, schedule save or commit fails.
			Dim newBigintID As Long = CType(paramID.Value, Long)
               ' For a child object, the parent folder's content-modified pair becomes this
               ' object's ModifieLe and ModifiePar; MinValue and the empty string tell
               ' UpdateContentDatesOfParent to leave the consulted pair alone.
               If newObjet.IDParent > 0 Then
                   UpdateContentDatesOfParent(newObjet.IDParent, DateTime.MinValue, String.Empty, newObjet.ModifieLe, newObjet.ModifiePar)
               End If

               If newObjet.CalendrierConservation IsNot Nothing Then
                   ' The retention schedule is saved under the new id inside the same transaction,
                   ' so a failure there also undoes the insert when this call owns the
                   ' transaction.
                   SauvegardeCalendrier(newObjet.CalendrierConservation, newBigintID)
               End If

               ' Commit happens only for an owned transaction; after it, or directly when joined
               ' to the caller's transaction, the generated id is written back to newObjet.
               If bInTransaction Then
                   Session.CommitTransaction()
               End If
			' MAJ valeur de l'ID  
			newObjet.ID = newBigintID
		Catch ex As Exception
               ' Rollback is limited to an owned transaction; a joined transaction is left to the
               ' caller, who receives the wrapped DALException.
               If bInTransaction Then
                   Session.RollbackTransaction()
               End If

               m_logger.Error("Erreur à l'exécution de la fonction 'SaveObjet'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "SaveObjet") & ex.Message, ex)
           Finally
               If cmd IsNot Nothing Then
                   cmd.Dispose()
               End If
           End Try
       End Sub
       Private Sub SaveObjet_Iface(ByVal newObjet As GEDObjet) Implements IObjetDAL.SaveObjet
           SaveObjet(newObjet)
       End Sub

       ''' <summary>
       ''' Rewrites every editable column of an existing row from the object. updateDates False
       ''' skips stamping the modification date and author and skips the parent refresh;
       ''' updateCalender False skips the retention schedule. UpdateContentDatesOfParent and
       ''' UpdateViewingDate pass both as False to write tracking fields alone.
       ''' </summary>
       Protected Sub UpdateObjet(ByVal objObjet As GEDObjet, Optional ByVal updateDates As Boolean = True, Optional ByVal updateCalender As Boolean = True)
           Dim bInTransaction As Boolean
           If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
               bInTransaction = True
               Session.BeginTransaction()
           End If

           Dim cmd As SqlCommand = Nothing
           cmd = New SqlCommand
           cmd.CommandType = CommandType.Text
           cmd.Connection = DataSourceConnection
           Session.BindToTransaction(cmd)

           ' creele, creepar, idConvention, supprime and the recycle-bin columns are left out;
           ' they change only through SaveObjet, UpdateIdConvention, DeleteObjet and RestoreObjet.
           cmd.CommandText = "UPDATE objet SET idParent=@idParent, modifiele=@Modifiele, titre=@Titre, description=@Description," &
                                            " modifiepar=@ModifierPar, type=@Type, ObjetSecureSID=@SID, Icone=@icone," &
                                            " iduniteadministrative=@iduniteadministrative, idconfidentiality=@idconfidentiality," &
                                            " consultele=@consultele, consultepar=@consultepar, contenuconsultele=@contenuconsultele," &
                                            " contenuconsultepar=@contenuconsultepar, contenumodifiele=@contenumodifiele," &
                                            " contenumodifiepar=@contenumodifiepar, marqueur=@marqueur, modifmarqueurusager=@modifmarqueurusager, jsonStructureTitre=@jsonStructureTitre WHERE id = @dataId"
           ' Stamping happens before the parameters are built, so the new modification values are
           ' the ones written.
           If updateDates Then
               objObjet.ModifyDateModifUserProperties()
           End If
           ' This override runs even when updateDates is False, so a set Microsoft 365
           ' modification date replaces ModifieLe on every update.
           If objObjet.ModifiedDateMicrosoft365 > DateTime.MinValue Then
               objObjet.ModifieLe = objObjet.ModifiedDateMicrosoft365
           End If
           MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, objObjet.ModifieLe)
           MssqlCommun.AddParamToCommand(cmd, "ModifierPar", SqlDbType.VarChar, objObjet.ModifiePar)
           MssqlCommun.AddParamToCommand(cmd, "idParent", SqlDbType.BigInt, objObjet.IDParent)
           MssqlCommun.AddParamToCommand(cmd, "Titre", SqlDbType.VarChar, objObjet.Titre)
           MssqlCommun.AddParamToCommand(cmd, "Description", SqlDbType.VarChar, objObjet.description)
           MssqlCommun.AddParamToCommand(cmd, "Type", SqlDbType.Int, CType(objObjet.Type, Int32))
           MssqlCommun.AddParamToCommand(cmd, "SID", SqlDbType.NVarChar, objObjet.GetSID)
           If objObjet.NumeroIcone Is Nothing Then
               MssqlCommun.AddParamToCommand(cmd, "icone", SqlDbType.NVarChar, DBNull.Value)
           Else
               MssqlCommun.AddParamToCommand(cmd, "icone", SqlDbType.NVarChar, objObjet.NumeroIcone)
           End If
           If objObjet.IdUniteAdministrative = 0 Then
               MssqlCommun.AddParamToCommand(cmd, "iduniteadministrative", SqlDbType.BigInt, DBNull.Value)
           Else
               MssqlCommun.AddParamToCommand(cmd, "iduniteadministrative", SqlDbType.BigInt, objObjet.IdUniteAdministrative)
           End If
           If objObjet.IdConfidentiality = -1 Then
               MssqlCommun.AddParamToCommand(cmd, "idconfidentiality", SqlDbType.BigInt, DBNull.Value)
           Else
               MssqlCommun.AddParamToCommand(cmd, "idconfidentiality", SqlDbType.BigInt, objObjet.IdConfidentiality)
           End If
           ' DateTime.MinValue stands for an unset date and is stored as NULL. On reload,
           ' CreateObjObjectFromDataReader skips NULL columns, so the property keeps whatever
           ' value the target instance already held.
           If objObjet.ConsulteLe = DateTime.MinValue Then
               MssqlCommun.AddParamToCommand(cmd, "consultele", SqlDbType.DateTime, DBNull.Value)
           Else
               MssqlCommun.AddParamToCommand(cmd, "consultele", SqlDbType.DateTime, objObjet.ConsulteLe)
           End If
           If String.IsNullOrEmpty(objObjet.ConsultePar) Then
               MssqlCommun.AddParamToCommand(cmd, "consultepar", SqlDbType.VarChar, DBNull.Value)
           Else
               MssqlCommun.AddParamToCommand(cmd, "consultepar", SqlDbType.VarChar, objObjet.ConsultePar)
           End If
           If objObjet.ContenuConsulteLe = DateTime.MinValue Then
               MssqlCommun.AddParamToCommand(cmd, "contenuconsultele", SqlDbType.DateTime, DBNull.Value)
           Else
               MssqlCommun.AddParamToCommand(cmd, "contenuconsultele", SqlDbType.DateTime, objObjet.ContenuConsulteLe)
           End If
           If String.IsNullOrEmpty(objObjet.ContenuConsultePar) Then
               MssqlCommun.AddParamToCommand(cmd, "contenuconsultepar", SqlDbType.NVarChar, DBNull.Value)
           Else
               MssqlCommun.AddParamToCommand(cmd, "contenuconsultepar", SqlDbType.NVarChar, objObjet.ContenuConsultePar)
           End If
           If objObjet.ContenuModifieLe = DateTime.MinValue Then
               MssqlCommun.AddParamToCommand(cmd, "contenumodifiele", SqlDbType.DateTime, DBNull.Value)
           Else
               MssqlCommun.AddParamToCommand(cmd, "contenumodifiele", SqlDbType.DateTime, objObjet.ContenuModifieLe)
           End If
           If String.IsNullOrEmpty(objObjet.ContenuModifiePar) Then
               MssqlCommun.AddParamToCommand(cmd, "contenumodifiepar", SqlDbType.NVarChar, DBNull.Value)
           Else
               MssqlCommun.AddParamToCommand(cmd, "contenumodifiepar", SqlDbType.NVarChar, objObjet.ContenuModifiePar)
           End If
           MssqlCommun.AddParamToCommand(cmd, "marqueur", SqlDbType.Int, objObjet.Marqueur)
           If String.IsNullOrEmpty(objObjet.ModifMarqueurUsager) Then
               MssqlCommun.AddParamToCommand(cmd, "modifmarqueurusager", SqlDbType.NVarChar, DBNull.Value)
           Else
               MssqlCommun.AddParamToCommand(cmd, "modifmarqueurusager", SqlDbType.NVarChar, objObjet.ModifMarqueurUsager)
           End If
           If String.IsNullOrEmpty(objObjet.JsonStructureTitre) Then
               MssqlCommun.AddParamToCommand(cmd, "jsonStructureTitre", SqlDbType.VarChar, DBNull.Value)
           Else
               MssqlCommun.AddParamToCommand(cmd, "jsonStructureTitre", SqlDbType.VarChar, objObjet.JsonStructureTitre)
           End If
           ' Only the row whose id matches is updated; an id with no row updates nothing, and no
           ' error is raised for it.
           MssqlCommun.AddParamToCommand(cmd, "dataId", SqlDbType.BigInt, objObjet.ID)

           Try
               cmd.ExecuteNonQuery()
               ' The parent lookup runs before the IDParent check, so it queries even for root
               ' objects.
               Dim parentExist As Boolean = IsParentExist(objObjet.IDParent)
               ' Only a date-stamping update refreshes the parent, and only when the parent row is
               ' found; callers passing updateDates False handle any parent refresh themselves.
               If objObjet.IDParent > 0 AndAlso updateDates Then
                   If parentExist Then
                       UpdateContentDatesOfParent(objObjet.IDParent, DateTime.MinValue, String.Empty, objObjet.ModifieLe, objObjet.ModifiePar)
                   End If
               End If

               ' The schedule is saved under the object's own id only when the flag allows it and
               ' the object carries one.
               If updateCalender AndAlso objObjet.CalendrierConservation IsNot Nothing Then
                   SauvegardeCalendrier(objObjet.CalendrierConservation, objObjet.ID)
               End If

               If bInTransaction Then
                   Session.CommitTransaction()
               End If
           Catch ex As Exception
               If bInTransaction Then
                   Session.RollbackTransaction()
               End If

               m_logger.Error("Erreur à l'exécution de la fonction 'UpdateObjet'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "UpdateObjet") & ex.Message, ex)
           Finally
               If cmd IsNot Nothing Then
                   cmd.Dispose()
               End If
           End Try
       End Sub
       ''' <summary>
       ''' Interface entry; the optional defaults match the Protected method, so both paths stamp
       ''' dates and save the schedule unless told otherwise.
       ''' </summary>
       Private Sub UpdateObjet_Iface(ByVal objObjet As GEDObjet, Optional ByVal updateDates As Boolean = True, Optional ByVal updateCalender As Boolean = True) Implements IObjetDAL.UpdateObjet
           UpdateObjet(objObjet, updateDates, updateCalender)
       End Sub

       ''' <summary>
       ''' Met à jour les dates du contenu dans le parent si c'est un répertoire
       ''' </summary>
       ''' <param name="idParent"></param>
       ''' <param name="contenuConsulteLe"></param>
       ''' <param name="contenuConsultePar"></param>
       ''' <param name="contenuModifieLe"></param>
       ''' <param name="contenuModifiePar"></param>
       ''' <remarks></remarks>
       Private Sub UpdateContentDatesOfParent(ByVal idParent As Long, ByVal contenuConsulteLe As DateTime, ByVal contenuConsultePar As String, ByVal contenuModifieLe As DateTime, ByVal contenuModifiePar As String) Implements IObjetDAL.UpdateContentDatesOfParent
           ' The parent is loaded through the same Session; its rewrite below goes through this
           ' class's UpdateObjet and so joins any transaction already open.
           Dim objParent As GEDObjet = ObjetSysteme.GetObjetSimple(idParent, Session)

           ' Only the three folder kinds (Dossier, DossierGID, Dossier365) carry content dates; a parent of any
           ' other type is left untouched. The parent is then rewritten with updateDates and
           ' updateCalender both False. Its own modified date and author are not stamped, its
           ' retention schedule is not rewritten, and UpdateObjet does not climb on to the
           ' grandparent, so propagation stops one level up.
           If objParent.Type = GEDObjetTypes.Dossier OrElse objParent.Type = GEDObjetTypes.DossierGID OrElse objParent.Type = GEDObjetTypes.Dossier365 Then
               ' DateTime.MinValue and the empty string mean leave as is, so one call can refresh
               ' just the consulted pair or just the modified pair. Example: DeleteObjet passes
               ' MinValue, empty, its recycle time and user, which changes only ContenuModifieLe
               ' and ContenuModifiePar.
               If contenuConsulteLe <> DateTime.MinValue Then
                   objParent.ContenuConsulteLe = contenuConsulteLe
               End If
               If Not String.IsNullOrEmpty(contenuConsultePar) Then
                   objParent.ContenuConsultePar = contenuConsultePar
               End If
               If contenuModifieLe <> DateTime.MinValue Then
                   objParent.ContenuModifieLe = contenuModifieLe
               End If
               If Not String.IsNullOrEmpty(contenuModifiePar) Then
                   objParent.ContenuModifiePar = contenuModifiePar
               End If

               ' WARNING! -> DO NOT CHANGE THE OTHER DATES PROPERTIES!!!
               UpdateObjet(objParent, False, False)
           End If

       End Sub

       ''' <summary>
       ''' Records who viewed the object and when, first on the object, then as the
       ''' content-consulted pair of its parent. Each UpdateObjet commits on its own unless the
       ''' caller already holds a transaction, in which case both writes share it.
       ''' </summary>
       Private Sub UpdateViewingDate(ByVal objObjet As GEDObjet) Implements IObjetDAL.UpdateViewingDate
           ' The viewer name comes from the current thread's principal, so calling code must have
           ' set Thread.CurrentPrincipal to the user.
           Dim viewedAt As DateTime = DateTime.Now, viewedBy As String = System.Threading.Thread.CurrentPrincipal.Identity.Name

           objObjet.ConsulteLe = viewedAt
           objObjet.ConsultePar = viewedBy
           ' WARNING! -> DO NOT CHANGE THE OTHER DATES PROPERTIES!!!
           UpdateObjet(objObjet, False, False)
           ' Viewing touches only the parent's consulted pair; MinValue and the empty string leave
           ' its content-modified pair unchanged.
           If objObjet.IDParent > 0 Then
               UpdateContentDatesOfParent(objObjet.IDParent, viewedAt, viewedBy, DateTime.MinValue, String.Empty)
           End If
       End Sub

       '''<summary>
       '''Update aux conventions
       '''</summary>
       ''' <param name="idConv">id de convention du parent de l'objet</param>
       ''' <param name="id">objet pour qui l'id de la convention doit etre sauvgardé</param>
       ''' <remarks></remarks>
       Protected Sub UpdateIdConvention(ByVal idConv As Long, ByVal id As Long)
           ' Changes only IdConvention, a column UpdateObjet never writes, under the same
           ' transaction-ownership rule as the other writes.
           Dim bInTransaction As Boolean
           If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
               bInTransaction = True
               Session.BeginTransaction()
           End If

           Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand("UPDATE objet SET IdConvention = @idConv WHERE id = @dataId", DataSourceConnection)
           Session.BindToTransaction(cmd)
           MssqlCommun.AddParamToCommand(cmd, "idConv", SqlDbType.BigInt, idConv)
           MssqlCommun.AddParamToCommand(cmd, "dataId", SqlDbType.BigInt, id)

           Try
               cmd.ExecuteNonQuery()

               If bInTransaction Then
                   Session.CommitTransaction()
               End If
           Catch ex As Exception
               If bInTransaction Then
                   Session.RollbackTransaction()
               End If

               m_logger.Error("Erreur à l'exécution de la fonction 'UpdateIdConvention'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "UpdateIdConvention") & ex.Message, ex)
           Finally
               If cmd IsNot Nothing Then
                   cmd.Dispose()
               End If
           End Try
       End Sub
       Private Sub UpdateIdConvention_Iface(ByVal idConv As Long, ByVal id As Long) Implements IObjetDAL.UpdateIdConvention
           UpdateIdConvention(idConv, id)
       End Sub

       ''' <summary>
       ''' Supprime logiquement un objet (marquage de l'objet pour suppression et ajout à la corbeille)
       ''' </summary>
       ''' <param name="obj">objet à supprimer</param>
       ''' <remarks></remarks>
       Protected Sub DeleteObjet(ByVal obj As GEDObjet)
           ' Logical delete: the row stays, flagged with SUPPRIME 'O' and recycle-bin stamps. The
           ' permission and quota checks run before any SQL; then the row is flagged, the counter
           ' raised, referencing tasks and shortcuts removed and the parent refreshed, all within
           ' one transaction.
           Dim bInTransaction As Boolean
           Dim cmd As SqlCommand = Nothing
           If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
               bInTransaction = True
               Session.BeginTransaction()
           End If

           Try
               ' When a principal is attached, permission code 4 on the object is required; with
               ' AlrotoPrincipal Nothing the check is skipped entirely.
               If obj.AlrotoPrincipal IsNot Nothing AndAlso Not obj.AlrotoPrincipal.HasPermissions(4, obj) Then
                   Throw New NoPermissionToDestroyException(DALException.GetErrorMessage("NoPermissionToDestroyException"))
               End If

               ' Quota settings and the deleted-object counter are read for the object's
               ' convention.
               Dim param As Parametres = Parametres.GetParameters(Session, obj.IdConvention)

               ' Tasks are exempt from the recycle-bin quota, and a MaxObjSuppr of 0 or less
               ' means no limit. The check uses the count before this delete: with Max 100, a
               ' count of 99 is allowed and becomes 100, while a count of 100 is refused.
               If obj.Type <> GEDObjetTypes.Task AndAlso param.MaxObjSuppr > 0 AndAlso param.MaxObjSuppr <= param.NbrObjSuppr Then
                   Throw New MaxObjSupprException(DALException.GetErrorMessage("MaxObjSupprException"))
               End If

               cmd = New SqlCommand()
               cmd.CommandType = CommandType.Text
               cmd.Connection = DataSourceConnection
               Session.BindToTransaction(cmd)

               ' Only the flag and recycle-bin stamps change; modifiele and modifiepar stay as
               ' they were.
               cmd.CommandText = "UPDATE OBJET SET SUPPRIME = 'O', CORBEILLELE = @CorbeilleLe, CORBEILLEPAR = @CorbeillePar " &
                                 " WHERE ID = @DataId"

               ' The same timestamp and user are stored on the row and reused for the parent's
               ' content-modified pair, so both agree.
               Dim corbeilleLe As DateTime = DateTime.Now, corbeillePar As String = System.Threading.Thread.CurrentPrincipal.Identity.Name
               MssqlCommun.AddParamToCommand(cmd, "CorbeilleLe", SqlDbType.DateTime, corbeilleLe)
               MssqlCommun.AddParamToCommand(cmd, "CorbeillePar", SqlDbType.VarChar, corbeillePar)
               MssqlCommun.AddParamToCommand(cmd, "dataId", SqlDbType.BigInt, obj.ID)
               cmd.ExecuteNonQuery()

               ' The quota counter rises by one per object sent to the recycle bin; tasks are
               ' not counted (see UpdateNbrObjSupprParam).
               Me.UpdateNbrObjSupprParam(obj, 1)

               ' Shortcuts and tasks skip the task lookup. For other types, every referencing task
               ' is deleted when IsValidMainDocTask is set; otherwise the first task found throws
               ' TaskInProgressFoundException naming its id, and an owned transaction rolls back
               ' the flag and counter change too.
               If obj.Type <> GEDObjetTypes.Raccourci AndAlso obj.Type <> GEDObjetTypes.Task Then

                   Dim tasks As SortableBindingList(Of Task) = Task.GetTasksReferencesForDelete(Session, obj.ID)
                   If (tasks.Count) > 0 Then
                       For Each t As Task In tasks
                           If param.IsValidMainDocTask Then
                               t.Delete(Session)
                           Else
                               Throw New TaskInProgressFoundException(DALException.GetErrorMessage("TaskInProgressFoundException") & " (" & t.ID.ToString() & ")")
                           End If
                       Next
                   End If
               End If

               ' Shortcuts tied to the object's id are removed together with it.
               If Raccourci.HasRaccourci(obj.ID, Session) Then
                   Raccourci.DeleteAllRaccourci(obj.ID, Session)
               End If

               If obj.IDParent > 0 Then
                   UpdateContentDatesOfParent(obj.IDParent, DateTime.MinValue, String.Empty, corbeilleLe, corbeillePar)
               End If

               If bInTransaction Then
                   Session.CommitTransaction()
               End If

           Catch ex As NoPermissionToDestroyException
               ' These three domain exceptions are rethrown unchanged and unlogged after rollback,
               ' so callers see the specific reason; anything else is logged and wrapped below.
               If bInTransaction Then
                   Session.RollbackTransaction()
               End If
               Throw
           Catch ex As MaxObjSupprException
               If bInTransaction Then
                   Session.RollbackTransaction()
               End If
               Throw

           Catch ex As TaskInProgressFoundException
               If bInTransaction Then
                   Session.RollbackTransaction()
               End If

               Throw
           Catch ex As Exception
               If bInTransaction Then
                   Session.RollbackTransaction()
               End If

               m_logger.Error("Erreur à l'exécution de la fonction 'DeleteObjet'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "DeleteObjet") & ex.Message, ex)
           Finally
               If Not cmd Is Nothing Then
                   cmd.Dispose()
               End If
           End Try
       End Sub
       Private Sub DeleteObjet_Iface(ByVal obj As GEDObjet) Implements IObjetDAL.DeleteObjet
           DeleteObjet(obj)
       End Sub

       ''' <summary>
       ''' Supprime définitivement un objet
       ''' </summary>
       ''' <param name="obj">Objet à supprimer définitivement</param>
       ''' <remarks></remarks>
       Protected Sub DeleteObjetPermanently(ByVal obj As GEDObjet)
           ' Physical delete: recycle-bin shortcuts of the object are removed first, then the
           ' objet row, then the deleted-object counter drops by one unless the object is a task.
           ' No permission check, quota check or parent refresh happens here.
           Dim bInTransaction As Boolean
           Dim cmd As SqlCommand = Nothing
           If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
               bInTransaction = True
               Session.BeginTransaction()
           End If
           Try
               If Raccourci.HasRaccourciSupprime(obj.ID, Session) Then
                   Raccourci.DeleteAllRaccourciPermanently(obj.ID, Session)
               End If

               cmd = New SqlCommand()
               cmd.CommandType = CommandType.Text
               cmd.Connection = DataSourceConnection
               Session.BindToTransaction(cmd)

               ' T-SQL accepts DELETE without FROM; the statement removes at most the row with
               ' this id.
               cmd.CommandText = "DELETE objet WHERE id = @DataId"
               MssqlCommun.AddParamToCommand(cmd, "dataId", SqlDbType.BigInt, obj.ID)
               cmd.ExecuteNonQuery()
               ' The decrement offsets the increment made when DeleteObjet sent the object to the
               ' recycle bin.
               UpdateNbrObjSupprParam(obj, -1)
               If bInTransaction Then
                   Session.CommitTransaction()
               End If
           Catch ex As Exception
               If bInTransaction Then
                   Session.RollbackTransaction()
               End If

               m_logger.Error("Erreur à l'exécution de la fonction 'DeleteObjetPermanently'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "DeleteObjetPermanently") & ex.Message, ex)
           Finally
               If Not cmd Is Nothing Then
                   cmd.Dispose()
               End If
           End Try
       End Sub
       Private Sub DeleteObjetPermanently_Iface(ByVal obj As GEDObjet) Implements IObjetDAL.DeleteObjetPermanently
           DeleteObjetPermanently(obj)
       End Sub

	''' <summary>
	''' Restaure un objet supprimé (Annule la suppression depuis la corbeille)
	''' </summary>
	''' <param name="obj">objet à restaurer</param>
	''' <remarks></remarks>
	Protected Sub RestoreObjet(ByVal obj As GEDObjet)
           ' Reverses DeleteObjet: clears the flag and recycle-bin stamps, stamps modification
           ' with now and the current user, lowers the counter by one and refreshes the parent's
           ' content-modified pair with the same stamp.
           Dim bInTransaction As Boolean
           If Session.TransactionState = DALSession.TransactionStates.NoTransaction Then
               bInTransaction = True
               Session.BeginTransaction()
           End If
           Dim sql As String
           sql = "UPDATE OBJET SET SUPPRIME='N', CORBEILLELE=Null, CORBEILLEPAR=Null, MODIFIELE=@Modifiele, MODIFIEPAR=@Modifiepar " & _
           " WHERE ID = @DataId "

           Dim cmd As SqlCommand = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)
           Session.BindToTransaction(cmd)

           ' One timestamp and user feed both the row and the parent refresh, so the two match.
           Dim modifieLe As DateTime = DateTime.Now, modifiePar As String = System.Threading.Thread.CurrentPrincipal.Identity.Name
           MssqlCommun.AddParamToCommand(cmd, "Modifiele", SqlDbType.DateTime, modifieLe)
           MssqlCommun.AddParamToCommand(cmd, "ModifiePar", SqlDbType.VarChar, modifiePar)

           MssqlCommun.AddParamToCommand(cmd, "dataId", SqlDbType.BigInt, obj.ID)

           Try
               cmd.ExecuteNonQuery()

               ' Mise à jour du nombre dobjet supprimés par parametre de la GED
               Me.UpdateNbrObjSupprParam(obj, -1)

               If obj.IDParent > 0 Then
                   UpdateContentDatesOfParent(obj.IDParent, DateTime.MinValue, String.Empty, modifieLe, modifiePar)
               End If

               If bInTransaction Then
                   Session.CommitTransaction()
               End If
           Catch ex As Exception
               If bInTransaction Then
                   Session.RollbackTransaction()
               End If

               m_logger.Error("Erreur à l'exécution de la fonction 'RestoreObjet'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "RestoreObjet") & ex.Message, ex)
           Finally
               If Not cmd Is Nothing Then
                   cmd.Dispose()
               End If
           End Try
       End Sub
       Private Sub RestoreObjet_Iface(ByVal obj As GEDObjet) Implements IObjetDAL.RestoreObjet
           RestoreObjet(obj)
       End Sub

	''' <summary>
	''' Renvoi l'ID de la convention associé à l'objet spécifié
	''' </summary>
	''' <param name="objectID">ID de l'objet</param>
	''' <returns>ID de la convention (objet pour convention)</returns>
	''' <remarks></remarks>
       Public Function GetConventionID(ByVal objectID As Long) As Long Implements IObjetDAL.GetConventionID
           ' Returns the object's stored convention id or, when that is NULL and the id itself
           ' belongs to a convention, the id itself.
           Dim ID As Long, sql As String = "SELECT IDCONVENTION FROM OBJET WHERE ID = @id", cmd As SqlCommand = Nothing
		Try
               cmd = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)
               Session.BindToTransaction(cmd)
               MssqlCommun.AddParamToCommand(cmd, "id", SqlDbType.BigInt, objectID)
			' Late-bound conversion of the scalar: a NULL IDCONVENTION arrives as DBNull and
			' raises InvalidCastException, handled below; a missing row yields Nothing, which
			' converts to 0.
			ID = cmd.ExecuteScalar()

           Catch ex As InvalidCastException
               ' When the stored convention ID cannot be read, the same command and @id parameter
               ' are reused against the convention table. If exactly one convention has this ID,
               ' the ID is returned as its own convention ID.
               cmd.CommandText = "SELECT COUNT(*) FROM convention WHERE id = @id"
               ' The same command and @id parameter are reused; the count comes back as Integer
               ' and widens to Long.
               Dim count As Long = cmd.ExecuteScalar()
               If count = 1 Then
                   ' Example: object 42 with a NULL IDCONVENTION and a convention row 42 present
                   ' returns 42.
                   ID = objectID
                   Return ID
               End If

               m_logger.Error("Erreur à l'exécution de la fonction 'GetConventionID'", ex)
			' No convention matches either, so the failure is reported with the object id.
			Throw New DALException("No record matches ID #" & objectID.ToString(), ex)
		Catch ex As Exception
			m_logger.Error("Erreur à l'exécution de la fonction 'GetConventionID'", ex)
			Throw New DALException(String.Format(ERRORMESSAGE, "GetConventionID") & ex.Message, ex)
		Finally
			If Not cmd Is Nothing Then cmd.Dispose()
		End Try

		Return ID
	End Function

	''' <summary>
	''' Renvoi True si un objet contient des sous-objets, False sinon
	''' </summary>
	''' <param name="objectID">ID de l'objets à examiner</param>
	''' <returns>True si l'objet a des sous-objets, False sinon</returns>
	''' <remarks></remarks>
       Public Function HasChildren(ByVal objectID As Long) As Boolean Implements IObjetDAL.HasChildren
           ' Counts rows of any state under the parent, so children sitting in the recycle bin
           ' (SUPPRIME 'O') still make the result True.
           Dim bHasChilds As Boolean
           Dim sql As String = "SELECT COUNT(*) FROM objet WHERE idParent = @idParent", cmd As SqlCommand = Nothing

           Try
               cmd = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)
               Session.BindToTransaction(cmd)

               MssqlCommun.AddParamToCommand(cmd, "idParent", SqlDbType.BigInt, objectID)
               bHasChilds = CLng(cmd.ExecuteScalar()) > 0
           Catch ex As DALException
               m_logger.Error("Erreur à l'exécution de la fonction 'HasChildren'", ex)
               Throw

           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'HasChildren'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "HasChildren") & ex.Message, ex)
           Finally
               If cmd IsNot Nothing Then cmd.Dispose()
           End Try

           Return bHasChilds
       End Function
#End Region

#Region "Fonctions distinctes entre versions 3.5 et 4.0 du Framework"

       ''' <summary>
       ''' Créer un objet depuis ses propriétés récupérées dans un reader (étape "read" déjà faite)
       ''' </summary>
       ''' <param name="objReader"></param>
       ''' <param name="ObjObjet"></param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Protected Function CreateObjObjectFromDataReader(ByRef objReader As SqlDataReader, ByVal ObjObjet As GEDObjet) As GEDObjet
           ' Fills the passed GEDObjet from the current row (Read already called) by column
           ' ordinal as laid out in SQLFETCHOBJET and returns the same instance. A NULL column
           ' leaves the matching property with whatever value it already had.
           Dim objResult As GEDObjet = ObjObjet, dataRow As SqlDataReader = objReader

           ' id, modifiele, creele and idConvention (ordinals 0, 2, 3 and 10) are read without a
           ' NULL check, so a NULL there makes the getter throw.
           objResult.ID = dataRow.GetInt64(0)
           If Not dataRow.IsDBNull(1) Then
               objResult.IDParent = dataRow.GetInt64(1)
           End If

           objResult.ModifieLe = dataRow.GetDateTime(2)
           objResult.CreerLe = dataRow.GetDateTime(3)

           If Not dataRow.IsDBNull(4) Then
               ' Every text column goes through EncodeString before it is assigned.
               objResult.Titre = EncodeString(dataRow.GetString(4))
           End If
           If Not dataRow.IsDBNull(5) Then
               objResult.description = EncodeString(dataRow.GetString(5))
           End If
           If Not dataRow.IsDBNull(6) Then
               objResult.CreerPar = EncodeString(dataRow.GetString(6))
           End If
           If Not dataRow.IsDBNull(7) Then
               objResult.ModifiePar = EncodeString(dataRow.GetString(7))
           End If
           If Not dataRow.IsDBNull(8) Then
               ' type, confidentialitylevel and marqueur are read with GetDecimal, so those
               ' columns hold decimal values; SaveObjet and UpdateObjet send type and marqueur as
               ' Int and SQL Server converts them on write.
               objResult.Type = dataRow.GetDecimal(8)
           End If
           If Not dataRow.IsDBNull(9) Then
               objResult.ObjetSecureSID = EncodeString(dataRow.GetString(9))
           End If
           objResult.IdConvention = dataRow.GetInt64(10)
           If Not dataRow.IsDBNull(11) Then
               objResult.NumeroIcone = EncodeString(dataRow.GetString(11))
           End If
           If Not dataRow.IsDBNull(12) Then
               objResult.Supprime = EncodeString(dataRow.GetString(12))
           End If
           If Not dataRow.IsDBNull(13) Then
               objResult.IdUniteAdministrative = dataRow.GetInt64(13)
           End If
           If Not dataRow.IsDBNull(14) Then
               objResult.IdConfidentiality = dataRow.GetInt64(14)
           End If
           If Not dataRow.IsDBNull(15) Then
               objResult.ConfidentialityLevel = dataRow.GetDecimal(15)
           End If
           If Not dataRow.IsDBNull(16) Then
               objResult.ConsulteLe = dataRow.GetDateTime(16)
           End If
           If Not dataRow.IsDBNull(17) Then
               objResult.ConsultePar = EncodeString(dataRow.GetString(17))
           End If
           If Not dataRow.IsDBNull(18) Then
               objResult.ContenuConsulteLe = dataRow.GetDateTime(18)
           End If
           If Not dataRow.IsDBNull(19) Then
               objResult.ContenuConsultePar = EncodeString(dataRow.GetString(19))
           End If
           If Not dataRow.IsDBNull(20) Then
               objResult.ContenuModifieLe = dataRow.GetDateTime(20)
           End If
           If Not dataRow.IsDBNull(21) Then
               objResult.ContenuModifiePar = EncodeString(dataRow.GetString(21))
           End If

           If Not dataRow.IsDBNull(22) Then
               objResult.Marqueur = dataRow.GetDecimal(22)
           End If
           If Not dataRow.IsDBNull(23) Then
               objResult.CorbeilleLe = dataRow.GetDateTime(23)
           End If
           If Not dataRow.IsDBNull(24) Then
               objResult.CorbeillePar = EncodeString(dataRow.GetString(24))
           End If

           If Not dataRow.IsDBNull(25) Then
               objResult.ModifMarqueurUsager = EncodeString(dataRow.GetString(25))
           End If
           If Not dataRow.IsDBNull(26) Then
               objResult.JsonStructureTitre = EncodeString(dataRow.GetString(26))
           End If
           ' Clears only the local alias; the reader stays open and the caller closes it.
           dataRow = Nothing

           Return objResult
       End Function
#End Region

#Region "Private and Protected Properties"
       ''' <summary>
       ''' Every command in the class uses the session's connection; DirectCast throws
       ''' InvalidCastException if the session holds another connection type.
       ''' </summary>
       Private ReadOnly Property DataSourceConnection() As SqlConnection
           Get
               Return DirectCast(Session.Connection, SqlConnection)
           End Get
       End Property
#End Region

#Region "Private Methods"
       ''' <summary>
       ''' Looks up the retention schedule stored under the object id; a missing schedule returns
       ''' Nothing instead of failing, and other errors are logged and rethrown unchanged.
       ''' </summary>
       Private Function fetchCalendrierClassification(ByVal IdCode As Long) As Calendrier
           Dim ICal As ICalendrierDAL = DirectCast(Factory.GetDAL(Session, "Calendrier"), ICalendrierDAL), CalConservation As Calendrier = Nothing
           Try
               CalConservation = ICal.FetchCalendrier(IdCode)
           Catch ex As RecordInexistantException
               Return Nothing
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'fetchCalendrierClassification'", ex)
               Throw
           End Try
           Return CalConservation
       End Function

       ''' <summary>
       ''' Sauvegarde du calendrier de conservation
       ''' </summary>
       ''' <remarks>Ne sauvegarde que s'il y a un changement de durée de conservation ou de marqueur</remarks>
       Private Function SauvegardeCalendrier(ByVal CalConservation As Calendrier, ByVal IdObjet As Long) As Calendrier
           ' Upsert by object id: the schedule is first tied to IdObjet, then a fetch decides
           ' between insert (on RecordInexistantException) and an update of the existing record
           ' with the passed values. Both calls go through the Calendrier DAL created from this
           ' Session.
           Dim ICal As ICalendrierDAL = DirectCast(Factory.GetDAL(Session, "Calendrier"), ICalendrierDAL), CalMaj As Calendrier = Nothing
           CalConservation.IdObjet = IdObjet

           Dim idCalTemp As Long = CalConservation.IdObjet

           Try
               CalMaj = ICal.FetchCalendrier(idCalTemp)
           Catch ex As RecordInexistantException
               ' An insert failure is thrown from inside this Catch, so the sibling Catch below
               ' does not log it; it propagates straight to SaveObjet or UpdateObjet, which log
               ' and wrap it.
               CalConservation = ICal.InsertCalendrier(CalConservation)
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'SauvegardeCalendrier'", ex)
               Throw
           End Try

           'Si Calendrier Existe Effectuer Une Mise à Jour
           If CalMaj IsNot Nothing Then
               ' CalMaj stays Nothing when the fetch failed and the insert ran, so the update runs
               ' only for a schedule that already existed.
               Try
                   ICal.UpdateCalendrier(CalConservation)
               Catch ex As Exception
                   m_logger.Error("Erreur à l'exécution de la fonction 'SauvegardeCalendrier'", ex)
                   Throw
               End Try
           End If

           Return CalConservation
       End Function

       ''' <summary>
       ''' Delegates to the Calendrier DAL, logging before rethrowing the original exception.
       ''' </summary>
       Private Sub DeleteCalendrier(ByVal IdObjet As Long)
           Dim ICal As ICalendrierDAL = DirectCast(Factory.GetDAL(Session, "Calendrier"), ICalendrierDAL)
           Try
               ICal.DeleteCalendrier(IdObjet)
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrier'", ex)
               Throw
           End Try
       End Sub

       ''' <summary>
       ''' Same delegation for the permanent removal of the schedule.
       ''' </summary>
       Private Sub DeleteCalendrierPermanently(ByVal IdObjet As Long)
           Dim ICal As ICalendrierDAL = DirectCast(Factory.GetDAL(Session, "Calendrier"), ICalendrierDAL)
           Try
               ICal.DeleteCalendrierPermanently(IdObjet)
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'DeleteCalendrierPermanently'", ex)
               Throw
           End Try
       End Sub

       ''' <summary>
       ''' Adjusts the deleted-object counter of the object's convention by Incr: +1 from
       ''' DeleteObjet, -1 from RestoreObjet and DeleteObjetPermanently. Tasks are skipped, matching
       ''' their exemption from the quota check in DeleteObjet.
       ''' </summary>
       Private Sub UpdateNbrObjSupprParam(ByVal obj As GEDObjet, ByVal Incr As Integer)
           Try
               'Mise à jour le nombre d'objet supprimé par paramètre de la GED
               If obj.Type <> GEDObjetTypes.Task Then Parametres.UpdateNbrObjSuppr(Session, obj.IdConvention, Incr)
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'UpdateNbrObjSupprParam'", ex)
               Throw
           End Try
       End Sub

#End Region
#Region "IObjetDAL"
	''' <summary>
	''' vérifier si un objet existe physiquement par son titre 
	''' </summary>
	''' <param name="titreObjet">objet à vérifier son titre existe</param>
	''' <param name="typeObjet">objet à vérifier son type</param>
	''' <param name="idUniteAdmin">objet à vérifier si c'est le bon unité admin</param>
	''' <param name="objetId">identifiant de l'objet à exclure de la vérification</param>
	Private Function CheckDuplicateObject(ByVal objetId As Long, ByVal titreObjet As String, ByVal typeObjet As Integer, ByVal idUniteAdmin As Long) As Integer Implements IObjetDAL.CheckDuplicateObject
           ' Counts objects outside the recycle bin with the same type and title in the same
           ' administrative unit, excluding objetId. idUniteAdmin 0 matches rows whose unit is
           ' NULL, as SaveObjet stores 0. Example: title A, unit 5, objetId 10 counts other rows
           ' titled A in unit 5; a row with a NULL unit is not counted.
           Dim cmd As SqlCommand = Nothing
		Dim sql = "SELECT COUNT(*) AS NBR FROM    OBJET WHERE	TYPE = @typeObjet AND 		SUPPRIME <> 'O' AND 		TITRE = @titreObjet AND 		(IDUNITEADMINISTRATIVE = @idUniteAdmin OR (@idUniteAdmin = 0 AND IDUNITEADMINISTRATIVE IS NULL)) AND         ID <> @objetID"
           Try
               cmd = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)
               Session.BindToTransaction(cmd)
               MssqlCommun.AddParamToCommand(cmd, "typeObjet", SqlDbType.BigInt, typeObjet)
               MssqlCommun.AddParamToCommand(cmd, "titreObjet", SqlDbType.VarChar, titreObjet)
               MssqlCommun.AddParamToCommand(cmd, "idUniteAdmin", SqlDbType.BigInt, idUniteAdmin)
			MssqlCommun.AddParamToCommand(cmd, "objetId", SqlDbType.BigInt, objetId)
			' The count is returned rather than a Boolean; 0 means no clash.
			Return CInt(cmd.ExecuteScalar())

           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'CheckDuplicateObject'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "CheckDuplicateObject") & ex.Message, ex)
           Finally
               If cmd IsNot Nothing Then cmd.Dispose()
           End Try
       End Function
       ''' <summary>
       ''' Tells whether a row with this id exists, whatever its SUPPRIME state. ExecuteScalar
       ''' returns the first column of the first row; with no row it returns Nothing, which CType
       ''' turns into 0, so the result is False.
       ''' </summary>
       Public Function IsParentExist(ByVal idParent As Long) As Boolean Implements IObjetDAL.IsParentExist
           Dim result As Boolean = False
           Dim cmd As SqlCommand = Nothing
           Dim sql = "select * from objet where id = @idPArent"
           Try
               cmd = MssqlCommun.CreateMssqlTextCommand(sql, DataSourceConnection)
               Session.BindToTransaction(cmd)
               MssqlCommun.AddParamToCommand(cmd, "idParent", SqlDbType.BigInt, idParent)
               If CType(cmd.ExecuteScalar(), Long) > 0 Then
                   result = True
               End If
           Catch ex As Exception
               m_logger.Error("Erreur à l'exécution de la fonction 'IsParentExist'", ex)
               Throw New DALException(String.Format(ERRORMESSAGE, "IsParentExist") & ex.Message, ex)
           Finally
               If cmd IsNot Nothing Then
                   cmd.Dispose()
               End If
           End Try
           Return result
       End Function
#End Region
   End Class
