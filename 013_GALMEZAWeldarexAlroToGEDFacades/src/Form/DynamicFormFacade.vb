' Stores dynamic form templates as documents in the document store and exports them as zip
' packages. Save is the entry point: a form with Id 0 becomes a new document in the convention's
' forms folder, whose object id becomes the form's Id, while an existing form renames that
' document and adds a version only when the uploaded bytes differ. The DAL row is written after
' the document, so it always carries the document id. ExportToFile runs a fixed chain of private
' steps (folder, INFOS.XML, content, title HTML, zip, cleanup), and the first step that fails
' stops the chain. Steps report failure through a ByRef exception, which is wrapped in a
' DALException.
Imports Ionic.Zip
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.GED.DAL.Form
Imports GALMEZA.Weldarex.AlroTo.GED.Form
Imports System.IO
Imports System.Xml

Namespace Form
    Public Class DynamicFormFacade

        Inherits Commun.Facades.Facades(Of IDynamicFormDAL, DynamicForm)

        ''' <summary>
        ''' Shared by every instance, so all facades of this type write to the same logger.
        ''' </summary>
        Private Shared m_logger As Commun.Logger = Commun.LoggingManager.GetLogger()
        ''' <summary>
        ''' The {0} slot receives the failing command's name, and callers append the inner
        ''' exception's message after the colon.
        ''' </summary>
        Private Const ERRORMESSAGE = "The following exception has been thrown while attempting to execute the '{0}' command on the facade class : "

        Public Overrides ReadOnly Property OnGetDal(ByVal session As DALSession) As Commun.DAL.IBaseDal(Of DynamicForm)
            Get
                ' The factory is looked up with the key "DynamicForm". CType throws
                ' InvalidCastException if the returned DAL does not implement IDynamicFormDAL.
                Return CType(DALFactory.GetDAL(session, "DynamicForm"), IDynamicFormDAL)
            End Get
        End Property

#Region "Methods public"

        ''' <summary>
        ''' Save entity avec un fichier
        ''' </summary>
        Public Sub Save(ByVal entity As DynamicForm, convention As Convention, ByVal user As AlrotoPrincipal, session As DALSession, ByVal streamFichier As IO.Stream)
            ' Any failure, including the argument checks, is logged and rethrown as a DALException
            ' whose message names 'Save'. A failure from UpdateNewFileObject arrives already
            ' wrapped and is wrapped a second time.
            Try
                If entity Is Nothing Then
                    Throw New ArgumentNullException("entity")
                End If
                If convention Is Nothing Then
                    Throw New ArgumentNullException("convention")
                End If
                If user Is Nothing Then
                    Throw New ArgumentNullException("user")
                End If
                'Add New File Object
                If entity.Id = 0 Then
                    ' String.Empty as the file name means the title gets no .doc or .docx suffix
                    ' on creation. The id of the new document becomes the form's Id, so the form
                    ' and its document share one id from here on.
                    Dim idObjet As Long = AddNewFileObject(entity, convention, user, session, streamFichier, String.Empty)
                    entity.Id = idObjet
                Else
                    ' A nonzero Id is treated as the id of an existing document, which
                    ' UpdateNewFileObject reloads with Fichier.GetFichier.
                    UpdateNewFileObject(entity, convention, user, session, streamFichier, String.Empty)
                End If
                'End
                CType(Me.CreateDal(session), IDynamicFormDAL).Save(entity)
                ' The DAL save runs only after the document step has succeeded, so a failed upload
                ' never leaves a form row without its document.
                streamFichier.Close()
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'Save'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Save") + ex.Message, ex)
            End Try
        End Sub
        ''' <summary>
        ''' Save avec le nom du fichier en paramétre  
        ''' </summary>
        Public Sub Save(ByVal entity As DynamicForm, convention As Convention, ByVal user As AlrotoPrincipal, session As DALSession, ByVal streamFichier As IO.Stream, nomFichier As String)
            ' Same flow as the other overload, but nomFichier decides whether the title or version
            ' name gets a .docx or .doc suffix.
            Try
                If entity Is Nothing Then
                    Throw New ArgumentNullException("entity")
                End If
                If convention Is Nothing Then
                    Throw New ArgumentNullException("convention")
                End If
                If user Is Nothing Then
                    Throw New ArgumentNullException("user")
                End If
                'Add New File Object
                If entity.Id = 0 Then
                    ' Passing the caller's file name here lets AddNewFileObject append the
                    ' extension to entity.TitleModelForm before the DAL save below persists that
                    ' title.
                    Dim idObjet As Long = AddNewFileObject(entity, convention, user, session, streamFichier, nomFichier)
                    entity.Id = idObjet
                Else
                    UpdateNewFileObject(entity, convention, user, session, streamFichier, nomFichier)
                End If
                'End
                CType(Me.CreateDal(session), IDynamicFormDAL).Save(entity)
                streamFichier.Close()
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'Save'", ex)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "Save") + ex.Message, ex)
            End Try
        End Sub

#End Region

#Region "Methods private"

        ''' <summary>
        ''' Add New File Object
        ''' </summary>
        Private Function AddNewFileObject(ByVal entity As DynamicForm, convention As Convention, ByVal user As AlrotoPrincipal, session As DALSession, ByVal streamFichier As IO.Stream, nomFichier As String) As Long
            ' The Using block disposes the caller's session when it exits, whether by return or by
            ' exception.
            Try
                If entity Is Nothing Then
                    Throw New ArgumentNullException("entity")
                End If
                If convention Is Nothing Then
                    Throw New ArgumentNullException("convention")
                End If
                If user Is Nothing Then
                    Throw New ArgumentNullException("user")
                End If
                Using session
                    ' The convention's forms folder id is the parent folder for the new document
                    ' and is also passed to the add command.
                    Dim dosID As Integer = CInt(convention.Params.CspFormsID)
                    Dim dossierParent As New Dossier
                    Dim DossierMD As InstanceMetadonneeList = Nothing
                    Dim calendar As Calendrier = Nothing
                    ' DossierMD and calendar start as Nothing. The following lines dereference
                    ' calendar, so they rely on this call having set both from the parent folder.
                    dossierParent.GetInfoParentFolder(dosID, session, GEDObjetTypes.Fichier, DossierMD, calendar)
                    Try
                        ' A transaction is opened only when none is active. The commit below runs
                        ' in both cases, so a transaction the caller had already opened is
                        ' committed here as well.
                        If session.TransactionState = DALSession.TransactionStates.NoTransaction Then session.BeginTransaction()
                        calendar.CalendrierCodeClassification = CodeClassification.GetCodeClassification(session, entity.IdCodeClass)
                        Dim codeClass = CodeClassification.GetCodeClassification(session, entity.IdCodeClass)
                        ' The calendar inherits a retention rule only when it has none (ID 0). For
                        ' example, a calendar with rule ID 0 and a classification code whose list
                        ' holds rules 7 and 9 takes rule 7, the first item.
                        If (calendar.CalendrierRegleConservation.ID = 0 AndAlso codeClass.ListeRegleConservation.Count > 0) Then
                            calendar.CalendrierRegleConservation = codeClass.ListeRegleConservation.Item(0)
                        End If
                        Dim file = New Fichier
                        file.Titre = entity.TitleModelForm
                        file.description = entity.TitleModelForm
                        file.IdConvention = convention.ID
                        file.CalendrierConservation = calendar
                        ' Zero is treated as "not set", so the Fichier keeps its own default
                        ' confidentiality.
                        If entity.IdConfidentiality <> 0 Then
                            file.IdConfidentiality = entity.IdConfidentiality
                        End If
                        ' A form with no administrative unit (0) files the document under the
                        ' user's default security unit.
                        If entity.IdUniteAdministrative = 0 Then
                            file.IdUniteAdministrative = user.SecurityUnitAdmDefault
                        Else
                            file.IdUniteAdministrative = entity.IdUniteAdministrative
                        End If
                        file.DynamicForm = True
                        If (Not nomFichier = String.Empty) Then
                            ' The check is a case-sensitive substring test. "plan.docx" gives the
                            ' title suffix ".docx", while "plan.DOCX" or "plan.pdf" gives ".doc".
                            ' Because entity is modified here, the suffixed title is what Save
                            ' later persists.
                            If nomFichier.Contains(".docx") Then
                                entity.TitleModelForm = entity.TitleModelForm & ".docx"
                            Else
                                entity.TitleModelForm = entity.TitleModelForm & ".doc"
                            End If
                        End If
                        ' The content type is fixed to Word. CInt on the length throws
                        ' OverflowException for streams longer than Integer.MaxValue bytes, which
                        ' rolls back through the handlers below.
                        Dim command = New GED.Command.AjouterDocumentCommand(file, streamFichier, CInt(streamFichier.Length), "APPLICATION/MSWORD", False, entity.TitleModelForm, dosID, user.Identity.Name, DossierMD, session, entity.ExtensionFile)
                        command.Executer()
                        ' The id is read after Executer, once the command has created the
                        ' document, and before the commit.
                        Dim fileID As Long = command.IdObjet
                        session.CommitTransaction()
                        streamFichier.Close()
                        Return fileID
                    Catch ex1 As DossierGIDUnitAdmException
                        ' Both handlers roll back only while a transaction is still open, then
                        ' rethrow. The outer Catch logs the failure, and Save wraps it.
                        If session.TransactionState = DALSession.TransactionStates.InTransaction Then session.RollbackTransaction()
                        Throw ex1
                    Catch ex2 As Exception
                        If session.TransactionState = DALSession.TransactionStates.InTransaction Then session.RollbackTransaction()
                        Throw ex2
                    End Try
                End Using
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'AddNewFileObject'", ex)
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' update New File Object
        ''' </summary>
        Private Sub UpdateNewFileObject(ByVal entity As DynamicForm, convention As Convention, ByVal user As AlrotoPrincipal, session As DALSession, ByVal streamFichier As IO.Stream, nomFichier As String)
            Try
                If entity Is Nothing Then
                    Throw New ArgumentNullException("entity")
                End If
                If convention Is Nothing Then
                    Throw New ArgumentNullException("convention")
                End If
                If user Is Nothing Then
                    Throw New ArgumentNullException("user")
                End If
                Using session
                    Try
                        ' As in AddNewFileObject, an existing transaction is reused, and the
                        ' commit below then closes it.
                        If session.TransactionState = DALSession.TransactionStates.NoTransaction Then
                            session.BeginTransaction()
                        End If
                        ' The form's Id is used directly as the document id, which relies on the
                        ' mapping set up by AddNewFileObject.
                        Dim file = Fichier.GetFichier(entity.Id, session)
                        file.Titre = entity.TitleModelForm
                        file.description = entity.TitleModelForm
                        ' The title and description are updated with the document's existing
                        ' metadata list, so this rename happens even when the content turns out to
                        ' be unchanged.
                        Dim command = New GED.Command.ModifierDocumentCommand(file, file.GetMetadataInstanceList(), session)
                        command.Executer()
                        'update file
                        Dim oldFileVersion As Stream
                        ' Current content lives either in the database, when IdRawData is
                        ' positive, or on disk under the version's unique file name. This same
                        ' branching appears again in CreateContent.
                        If file.VersionCourrante.IdRawData > 0 Then
                            Dim donneesFichier = New DataFichier()
                            Dim data = donneesFichier.Get(session, file.VersionCourrante.IdRawData)
                            oldFileVersion = data.Data
                        Else
                            oldFileVersion = AlroToUtils.ReadFileFromDisk(file.VersionCourrante.NomFichierUnique)

                        End If
                        ' A new version is added only when the bytes differ. Re-saving an
                        ' identical file changes only the title.
                        If IsFichiersDifferents(oldFileVersion, streamFichier) Then


                            ' The new version is a clone of the current one, so all its properties
                            ' start from the current version's values. When nomFichier is empty,
                            ' the version keeps the old file name.
                            Dim version As GED.VersionFichier = file.VersionCourrante.CloneVersion
                            version.ContentType = "APPLICATION/MSWORD"
                            If (Not nomFichier = String.Empty) Then
                                If nomFichier.Contains(".docx") Then
                                    version.NomFichier = entity.TitleModelForm & ".docx"
                                Else
                                    version.NomFichier = entity.TitleModelForm & ".doc"
                                End If
                            End If
                            version.UpdateObjProperties = True
                            ' The comparison above has reset streamFichier to position 0, so the
                            ' command reads the upload from its start. CInt has the same
                            ' Integer.MaxValue limit as the add path.
                            Dim addVersionCommand = New GED.Command.AjouterVersionDocumentCommand(version, streamFichier, CInt(streamFichier.Length), file.ID, user.Identity.Name, session, "", 0)
                            addVersionCommand.Executer()
                        End If
                        ' Both streams are closed on the success path only. An exception before
                        ' this line leaves them to the caller and to the garbage collector.
                        oldFileVersion.Close()
                        streamFichier.Close()
                        session.CommitTransaction()
                    Catch ex1 As DossierGIDUnitAdmException
                        If session.TransactionState = DALSession.TransactionStates.InTransaction Then session.RollbackTransaction()
                        Throw ex1
                    Catch ex2 As Exception
                        If session.TransactionState = DALSession.TransactionStates.InTransaction Then session.RollbackTransaction()
                        Throw ex2
                    End Try
                End Using
            Catch ex As Exception
                m_logger.Error("Erreur à l'exécution de la fonction 'UpdateNewFileObject'", ex)
                ' Unlike AddNewFileObject, this wraps the exception itself, so Save receives a
                ' DALException naming 'UpdateNewFileObject'.
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "UpdateNewFileObject") + ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Both streams must support seeking, because Position is assigned and Length is read. The
        ''' result is True when the contents differ.
        ''' </summary>
        Private Function IsFichiersDifferents(ByVal fichier1 As Stream, ByVal fichier2 As Stream) As Boolean

            'On rétablit la position au début
            Dim sontDifferents As Boolean = False
            ' Rewinding first makes the comparison cover the whole content, whatever was read from
            ' the streams before.
            fichier1.Position = 0
            fichier2.Position = 0


            'Si les longueurs diffèrent, alors les fichiers sont différents
            If (fichier1.Length <> fichier2.Length) Then
                ' On this early return both positions have already been reset to 0 above, so no
                ' rewind is needed.
                Return True
            End If

            'Vérification byte par byte
            Dim valeurLu As Integer

            ' Each pass reads one byte from each stream. ReadByte returns -1 at the end, and with
            ' equal lengths both streams reach -1 on the same pass. For example, two 3-byte
            ' streams equal byte for byte read 4 pairs, the last being (-1, -1), and the loop
            ' exits with False.
            Do
                Dim valeurFichier1 = fichier1.ReadByte
                Dim valeurFichier2 = fichier2.ReadByte

                ' The first differing pair ends the scan. For example, bytes 65,66,67 against
                ' 65,68,67 stop on the second pair and return True.
                If (valeurFichier1 <> valeurFichier2) Then
                    'Cela veut dire que les fichiers sont différents
                    sontDifferents = True
                    Exit Do
                End If

                ' Only the first stream's value is kept, because reaching this line means both
                ' values were equal.
                valeurLu = valeurFichier1
            Loop Until Not (valeurLu <> -1)

            'On rétablit la position au début
            fichier1.Position = 0
            ' Leaving both streams rewound lets the caller pass streamFichier straight on to the
            ' version command.
            fichier2.Position = 0

            Return sontDifferents
        End Function

        ''' <summary>
        ''' All forms of the convention are loaded, then filtered in memory. String.Equals is an
        ''' exact, case-sensitive ordinal match, so "Form" and "form" differ. An empty list is
        ''' returned when nothing matches.
        ''' </summary>
        Public Function GetEntitieByTitleModelForm(idConvention As Long, titleModelForm As String, session As DALSession) As SortableBindingList(Of DynamicForm)
            Dim list = New SortableBindingList(Of DynamicForm)
            ' GetAll comes from the base facade and is called with the convention id as its first
            ' argument.
            Dim listForm = Me.GetAll(idConvention, session)
            For Each conventionForm In listForm
                If String.Equals(conventionForm.TitleModelForm, titleModelForm) Then
                    list.Add(conventionForm)
                End If
            Next
            Return list
        End Function

        ''' <summary>
        ''' idForm is first treated as the id of a form link, and the result is True when that link
        ''' has a template.
        ''' </summary>
        Public Function IsDynamicFormExist(ByVal idForm As Long, objSession As DALSession) As Boolean

            Dim formLink As DynamicFormLink = Nothing
            Dim formLinkFacade = New DynamicFormLinkFacade
            Dim formulaire As DynamicForm = Nothing

            Try
                ' If the link facade returns Nothing without throwing, the result is False and the
                ' direct form check below is not tried.
                formLink = formLinkFacade.Get(idForm, objSession)
                If (Not formLink Is Nothing) Then
                    formulaire = formLink.DynamicFormTemplate
                End If
            Catch ex As Exception
                ' The fallback runs only when the link lookup throws. In that case idForm is
                ' checked as a form id through the DAL, and the form is loaded to confirm it.
                Dim dalForm = CType(Me.CreateDal(objSession), IDynamicFormDAL)
                If dalForm.IsDynamicFormExist(idForm) Then
                    formulaire = Me.Get(idForm, objSession)
                End If
            End Try

            If (Not formulaire Is Nothing) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Files are staged in path\IdOriginal, zipped to path\TitleModelForm.zip, and the staging
        ''' folder is then deleted. Each step stores its exception in catchException, and the first
        ''' False logs it and throws a DALException naming that step.
        ''' </summary>
        Public Overloads Sub ExportToFile(path As String, entity As DynamicForm, ByVal session As DALSession)
            ' One trailing backslash is removed so that the paths joined below do not double it.
            ' For example, "C:\out\" becomes "C:\out". An empty path gives index -1, and the Chars
            ' call throws before any folder exists.
            If (path.Chars(path.Length - 1) = "\") Then
                path = path.Substring(0, path.Length - 1)
            End If
            Dim catchException As System.Exception = Nothing
            If CreateTempFolder(path, Convert.ToString(entity.IdOriginal), catchException) = True Then
                ' The staging folder is named after the form's IdOriginal.
                Dim folderPath = path & "\" & Convert.ToString(entity.IdOriginal)
                If CreateInfoXML(folderPath, entity, catchException) = True Then
                    If CreateContent(folderPath, entity, session, catchException) = True Then
                        If (CreateTitleItemsHTML(folderPath, entity, catchException) = True) Then
                            ' The zip is written to the parent path rather than into the staging
                            ' folder, so the archive is not created inside the directory being
                            ' compressed.
                            If ZipFolder(folderPath, path, entity.TitleModelForm, catchException) = True Then
                                ' The staging folder is removed only after a successful zip.
                                ' Earlier failures leave it on disk.
                                If DeleteTempFolder(folderPath, catchException) = False Then
                                    m_logger.Error("Erreur à l'exécution de la fonction 'DeleteTempFolder'", catchException)
                                    Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "DeleteTempFolder") + catchException.Message, catchException)
                                End If
                            Else
                                m_logger.Error("Erreur à l'exécution de la fonction 'ZipFolder'", catchException)
                                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "ZipFolder") + catchException.Message, catchException)
                            End If
                        Else
                            m_logger.Error("Erreur à l'exécution de la fonction 'CreateTitleItemHTML'", catchException)
                            Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "CreateTitleItemHTML") + catchException.Message, catchException)
                        End If
                    Else
                        m_logger.Error("Erreur à l'exécution de la fonction 'CreateContentHTML'", catchException)
                        Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "CreateContentHTML") + catchException.Message, catchException)
                    End If
                Else
                    m_logger.Error("Erreur à l'exécution de la fonction 'CreateInfoXML'", catchException)
                    Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "CreateInfoXML") + catchException.Message, catchException)
                End If
            Else
                m_logger.Error("Erreur à l'exécution de la fonction 'CreateTempFolder'", catchException)
                Throw New Commun.DAL.DALException(String.Format(ERRORMESSAGE, "CreateTempFolder") + catchException.Message, catchException)
            End If
        End Sub

        Private Function CreateTempFolder(path As String, name As String, ByRef catchException As System.Exception) As Boolean
            Try
                ' CreateDirectory also succeeds when the folder already exists, so files left by
                ' an earlier export stay in place and are overwritten or included.
                Directory.CreateDirectory(path & "\" & name)
                Return True
            Catch ex As Exception
                catchException = ex
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes the form's settings and each control's properties into INFOS.XML as plain text
        ''' elements.
        ''' </summary>
        Private Function CreateInfoXML(path As String, entity As DynamicForm, ByRef catchException As System.Exception) As Boolean
            Dim xmlDoc = New XmlDocument()
            ' The declaration states UTF-8 and standalone "no".
            Dim xmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", "no")
            xmlDoc.AppendChild(xmlDeclaration)
            Dim nodeRoot As XmlElement = xmlDoc.CreateElement("DynamicForm")
            xmlDoc.AppendChild(nodeRoot)

            Dim element As XmlElement = xmlDoc.CreateElement("TitleModelForm")
            element.InnerText = entity.TitleModelForm
            nodeRoot.AppendChild(element)

            element = xmlDoc.CreateElement("GenerateNoResolution")
            element.InnerText = entity.GenerateNoResolution.ToString()
            nodeRoot.AppendChild(element)

            element = xmlDoc.CreateElement("ResoFolderIdGD")
            element.InnerText = entity.ResoFolderIdGD.ToString()
            nodeRoot.AppendChild(element)

            element = xmlDoc.CreateElement("CodeClassIdCSP")
            element.InnerText = entity.CodeClassIdCSP.ToString()
            nodeRoot.AppendChild(element)

            Dim subElement As XmlElement
            element = xmlDoc.CreateElement("ControlList")
            ' One Control element is written per control, in collection order. An empty collection
            ' yields an empty ControlList element.
            For Each control As DynamicFormControl In entity.Controls
                subElement = xmlDoc.CreateElement("Control")

                Dim controlInternal = xmlDoc.CreateElement("Label")
                controlInternal.InnerText = control.Label
                subElement.AppendChild(controlInternal)

                controlInternal = xmlDoc.CreateElement("Code")
                controlInternal.InnerText = control.Code
                subElement.AppendChild(controlInternal)

                controlInternal = xmlDoc.CreateElement("ControlType")
                ' The control type is written as its integer value, not its name.
                controlInternal.InnerText = Convert.ToInt32(control.ControlType).ToString()
                subElement.AppendChild(controlInternal)

                controlInternal = xmlDoc.CreateElement("Hidden")
                controlInternal.InnerText = control.Hidden.ToString()
                subElement.AppendChild(controlInternal)

                controlInternal = xmlDoc.CreateElement("EditFormat")
                controlInternal.InnerText = control.EditFormat
                subElement.AppendChild(controlInternal)

                controlInternal = xmlDoc.CreateElement("IsEditable")
                controlInternal.InnerText = control.IsEditable.ToString()
                subElement.AppendChild(controlInternal)

                controlInternal = xmlDoc.CreateElement("EditFormat2")
                controlInternal.InnerText = control.EditFormat2
                subElement.AppendChild(controlInternal)

                controlInternal = xmlDoc.CreateElement("NbColumns")
                controlInternal.InnerText = control.NbColumns
                subElement.AppendChild(controlInternal)

                controlInternal = xmlDoc.CreateElement("ColumnsTitles")
                controlInternal.InnerText = control.ColumnsTitles
                subElement.AppendChild(controlInternal)

                controlInternal = xmlDoc.CreateElement("AddLang2")
                controlInternal.InnerText = control.AddLang2.ToString()
                subElement.AppendChild(controlInternal)

                controlInternal = xmlDoc.CreateElement("BilingualColumnsTitles")
                controlInternal.InnerText = control.BilingualColumnsTitles
                subElement.AppendChild(controlInternal)
                element.AppendChild(subElement)
            Next
            nodeRoot.AppendChild(element)
            ' Only the save is guarded. An exception while building nodes, such as a Nothing
            ' Controls collection, propagates straight to ExportToFile's caller without going
            ' through catchException.
            Try
                xmlDoc.Save(path & "\" & "INFOS.XML")
                Return True
            Catch ex As Exception
                catchException = ex
                Return False
            End Try
        End Function

        Private Function CreateContent(path As String, entity As DynamicForm, session As DALSession, ByRef catchException As Exception) As Boolean
            Try
                ' The extension is taken from the current version's stored file name. For example,
                ' "Contrat.docx" gives ".docx" and the file CONTENT.docx. A name with no dot makes
                ' LastIndexOf return -1, Substring throws, and the step returns False.
                Dim fichierVersion = Fichier.GetFichier(entity.Id, session)
                Dim nomFichier As String = fichierVersion.VersionCourrante.NomFichier
                Dim fileExtension As String = nomFichier.Substring(nomFichier.LastIndexOf("."))
                Dim fichierDocument = Fichier.GetFichier(entity.Id, session)
                Dim inputStream As Stream

                ' Content comes from the database when IdRawData is positive, otherwise from disk
                ' by the unique file name.
                If fichierDocument.VersionCourrante.IdRawData > 0 Then
                    Dim donneesFichier = New DataFichier()
                    Dim data = donneesFichier.Get(session, fichierDocument.VersionCourrante.IdRawData)
                    inputStream = data.Data
                Else
                    inputStream = AlroToUtils.ReadFileFromDisk(fichierDocument.VersionCourrante.NomFichierUnique)
                End If

                ' File.Create overwrites any CONTENT file left in the folder by an earlier export.
                Dim outputStream = File.Create(path & "\" & "CONTENT" & fileExtension)
                inputStream.CopyTo(outputStream)
                inputStream.Close()
                outputStream.Close()
                Return True
            Catch ex As Exception
                catchException = ex
                Return False
            End Try
        End Function

        Private Function CreateTitleItemsHTML(path As String, entity As DynamicForm, ByRef catchException As Exception) As Boolean
            Try
                Dim titleItem1 = entity.TitleItem
                ' WriteLine adds a line break after the stored HTML. A Nothing TitleItem writes
                ' just that line break.
                Dim file1 = File.CreateText(path & "\" & "TITLEITEM.HTML")
                file1.WriteLine(titleItem1)
                file1.Close()
                ' TITLEITEM2.HTML is always created, so the package always has both files. It
                ' stays empty when TitleItem2 is Nothing or empty.
                Dim file2 = File.CreateText(path & "\" & "TITLEITEM2.HTML")

                If (Not String.IsNullOrEmpty(entity.TitleItem2)) Then

                    Dim titleItem2 = entity.TitleItem2
                    file2.WriteLine(titleItem2)
                End If
                file2.Close()
                Return True
            Catch ex As Exception
                catchException = ex
                Return False
            End Try
        End Function

        Private Function ZipFolder(filepath As String, outputFilePath As String, zipFileName As String, ByRef catchException As Exception) As Boolean
            Try
                ' Numbering starts at 1 and counts upward until it finds a free name. For example,
                ' if "Form.zip" and "Form (1).zip" both exist, the archive is saved as "Form
                ' (2).zip".
                Dim compressCount = 1
                Dim zip = New ZipFile
                ' The staging folder's files are added to the archive.
                zip.AddDirectory(filepath)
                If (File.Exists(outputFilePath & "\" & zipFileName & ".zip") = True) Then
                    While File.Exists(outputFilePath & "\" & zipFileName & " (" & Convert.ToString(compressCount) & ").zip") = True
                        compressCount = compressCount + 1
                    End While
                    zip.Save(outputFilePath & "\" & zipFileName & " (" & Convert.ToString(compressCount) & ").zip")
                    Return True
                Else
                    zip.Save(outputFilePath & "\" & zipFileName & ".zip")
                    Return True
                End If

            Catch ex As Exception
                catchException = ex
                Return False
            End Try
        End Function

        Private Function DeleteTempFolder(folderPath As String, ByRef catchException As System.Exception) As Boolean
            Try
                ' Deletion is recursive, so it removes the staged INFOS.XML, CONTENT and HTML
                ' files together with the folder.
                Directory.Delete(folderPath, True)
                Return True
            Catch ex As Exception
                catchException = ex
                Return False
            End Try
        End Function

#End Region

    End Class

End Namespace
