' Copies the documents and emails of one convention out of the document store into a folder tree
' on disk, either the whole convention or only the folders checked in the tree view. Load wires
' the shared DAL factory and ACL manager, opens the session kept in objSession, and fills the
' convention, state and administrative-unit lists that every export query filters on. In the
' normal mode each start button builds pathDest, recreates the folder hierarchy on disk, and
' records each folder's id and relative path in the index-aligned idCodeClass and path lists; the
' file and email exporters that run next look up an item's parent id there to choose its folder,
' falling back to pathDest, so they must follow the folder pass. When the ExtractionConstellio
' setting holds a non-empty value other than "FALSE", the full export skips the folder pass and
' writes ID-named files flat into pathDest, with no XML sidecars. Optional steps add XML metadata
' beside each item and remove folders left empty.
Imports GALMEZA.Weldarex.AlroTo.Commun
Imports GALMEZA.Weldarex.AlroTo.Commun.DAL
Imports GALMEZA.Weldarex.AlroTo.Commun.ACL
Imports GALMEZA.Weldarex.AlroTo.GED
Imports GALMEZA.Weldarex.AlroTo.GED.DAL
Imports System.Xml
Imports System.Configuration
Imports System.Web
Imports System.IO

Imports GALMEZA.ConversionWithAspose

Imports Telerik.WinControls
Imports Telerik.WinControls.UI

Public Class frm_massiveExport

    ''' <summary>
    ''' Shared logger, configured from logger.config next to the executable during Load; every
    ''' export method writes its per-item errors here, so it has to be set before any export runs.
    ''' </summary>
    Private Shared m_logger As Logger
    ''' <summary>
    ''' Destination root of the current export: the chosen folder followed by
    ''' "Convention_&lt;convention text&gt;\", so "D:\Out\" and "ABC" give "D:\Out\Convention_ABC\".
    ''' Each start button recomputes it, and every folder, file and XML path is this string plus a
    ''' relative part.
    ''' </summary>
    Dim pathDest As String = String.Empty
    ''' <summary>
    ''' Session opened in Load and passed to the DAL calls of the folder passes and of every
    ''' exporter; PopulateTreeView and PopulateParentNode open their own sessions instead.
    ''' </summary>
    Dim objSession As DALSession
    ''' <summary>
    ''' Folder ids kept index-aligned with path, so path(i) is the disk folder of idCodeClass(i).
    ''' Both lists are emptied when an export starts. Lookups take the first matching id.
    ''' </summary>
    Dim idCodeClass As New List(Of Long)
    ''' <summary>
    ''' Entries end with "\" and are relative to pathDest, for example "Admin\Paie\"; a child's
    ''' entry starts with its parent's entry.
    ''' </summary>
    Dim path As New List(Of String)
    ''' <summary>
    ''' Absolute path of the folder just created by a folder pass; it is only read right after being
    ''' set, for the CreateDirectory call and the debug log.
    ''' </summary>
    Dim strPath As String = String.Empty
    ''' <summary>
    ''' Checked tree nodes collected in pre-order by GetCheckedNodes just before a selection export;
    ''' the selection folder pass and both selection exporters iterate it, and PopulateTreeView
    ''' empties it when the tree is rebuilt.
    ''' </summary>
    Private m_CheckedNodes As New List(Of RadTreeNode)
    ''' <summary>
    ''' Set to the name of the tree-building routine while it runs and reset to empty on exit;
    ''' trvFolders_SelectedNodeChanged reads it so that selecting the root during PopulateTreeView
    ''' does not start a second load of the same children.
    ''' </summary>
    Dim functionCall As String = String.Empty

#Region "Initialisation du module"

    ''' <summary>
    ''' Builds the designer controls, then registers the Aspose license from the named file, so the
    ''' Aspose-based conversions used by the exporters run with it; this happens once per form
    ''' instance, before Load.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        Dim license As Aspose.Email.License = New Aspose.Email.License()
        license.SetLicense("Aspose.Total.NET.lic")
    End Sub

    ''' <summary>
    ''' Closing the form also closes the session held by the DAL factory singleton; the check skips
    ''' the call when GetInstance returns Nothing.
    ''' </summary>
    Private Sub frm_massiveExport_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        'Si on ferme AlroTo on ferme également la session de la DALFactory
        If DALFactory.GetInstance() IsNot Nothing Then
            DALFactory.GetInstance().CloseSession()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Setup order matters here: the factory has to be assigned to GEDEntite before OpenSession is
    ''' called through it, and the convention list has to be bound before LoadUnitesAdministratives
    ''' reads cbxConvention.SelectedValue. Labels come from localized resources, while the state
    ''' labels below are fixed French strings in code.
    ''' </summary>
    Private Sub frm_massiveExport_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'Langue
        Me.Text = My.Resources.frm_massiveExport_vb.Title
        lblConvention.Text = My.Resources.frm_massiveExport_vb.lblConvention
        lblDest.Text = My.Resources.frm_massiveExport_vb.lblDest
        btnStart.Text = My.Resources.frm_massiveExport_vb.btnStart
        btnStartSelection.Text = My.Resources.frm_massiveExport_vb.btnStartSelection
        btnExit.Text = My.Resources.frm_massiveExport_vb.btnExit
        chkExportFichier.Text = My.Resources.frm_massiveExport_vb.chkExportFichier
        chkExportCourriel.Text = My.Resources.frm_massiveExport_vb.chkExportCourriel

        'initialiser le logger
        LoggingManager.Configure(My.Application.Info.DirectoryPath & "\logger.config")
        ' Configure runs before GetLogger so that the returned logger follows logger.config.
        m_logger = LoggingManager.GetLogger

        'initialiser la DALFactory
        Dim objFactory As DALFactory = DALFactory.GetInstance()
        ' Entity classes and command classes receive the same factory instance, so sessions opened
        ' through either layer come from one source.
        GEDEntite.DALFactory = objFactory
        GALMEZA.Weldarex.AlroTo.Commun.Command.AbstractCommand.DALFactory = objFactory

        ' The admin group name comes from the NomGroupeAdmin app setting, and DACLManager is
        ' initialised with it before any data is read.
        Dim nomGroupeAdmin As String = ConfigurationManager.AppSettings.Item("NomGroupeAdmin")
        DACLManager.GetInstance.Init(nomGroupeAdmin)

        'ouverture de la session 
        objSession = GEDEntite.DALFactory.OpenSession

        'initialisation des conventions
        Using objSession

            ' The bound conventions provide the SelectedValue that every later query converts with
            ' CLng and uses as the convention id.
            cbxConvention.DataSource = Convention.ObtenirConventionList(objSession)
        End Using

        'initialisation des état (filtre)
        Dim table As New DataTable
        ' Filter table for cbxEtat, where VALUE is the key passed to the export queries and TEXT
        ' is the label; the first row, value "-1", is the one labelled for all states.
        table.Columns.Add("VALUE")
        table.Columns.Add("TEXT")
        table.Rows.Add("-1", "Tous les états")

        ' Only the five enum members tested below get a row, each with its numeric value as VALUE
        ' and a fixed French label; any other member of InitialEtatsCalendrier is left out of the
        ' filter.
        For Each etatCalendrier As Integer In [Enum].GetValues(GetType(InitialEtatsCalendrier))
            If etatCalendrier = InitialEtatsCalendrier.Actif Then

                table.Rows.Add(etatCalendrier, "Actif")
            ElseIf etatCalendrier = InitialEtatsCalendrier.SemiActif Then
                table.Rows.Add(etatCalendrier, "Semi-actif")
            ElseIf etatCalendrier = InitialEtatsCalendrier.Inactif Then
                table.Rows.Add(etatCalendrier, "Inactif")
            ElseIf etatCalendrier = InitialEtatsCalendrier.Detruit Then
                table.Rows.Add(etatCalendrier, "Détruit")
            ElseIf etatCalendrier = InitialEtatsCalendrier.Verse Then
                table.Rows.Add(etatCalendrier, "Versé")
            End If
        Next

        cbxEtat.DataSource = table
        ' Index 0 is the all-states row added before the loop, so exports start unfiltered by
        ' state.
        cbxEtat.SelectedIndex = 0

        'Récupérer les unités administratives
        LoadUnitesAdministratives()
    End Sub


#Region "Initialisation de l'arborescence/treeview"

    ''' <summary>
    ''' Rebuilds the whole tree for one convention. It clears the nodes and the checked list, reads
    ''' the convention, and adds a root node whose Name is the convention's DossierId as text and
    ''' whose Text is its title. It then selects and expands the root and fills it recursively
    ''' through PopulateParentNode. A sender of "user" switches to the wait cursor, which
    ''' bntLoadTreeview_Click puts back afterwards.
    ''' </summary>
    Private Sub PopulateTreeView(IDConvention As Long, sender As String)

        ' Set before any node is added so that SelectedNodeChanged, fired when the root gets
        ' selected below, skips its lazy load.
        functionCall = "PopulateTreeView"

        'Nettoyer le treeview
        trvFolders.Nodes.Clear()

        ' Old node references would point at removed nodes, so the checked list is emptied
        ' together with the tree.
        m_CheckedNodes.Clear()

        'Icone d'attente
        If sender = "user" Then
            Me.Cursor = Cursors.WaitCursor
        End If

        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession

        Dim objConvention As Convention = Convention.GetConvention(IDConvention, objSession)
        Dim folders As String = objConvention.DossierId
        ' DossierId is split on "/" and the loop adds one root node per token; a value without "/"
        ' gives a single token and so a single root.
        Dim tokenFolders() As String = folders.Split("/"c)

        Dim tmpFolder As String = String.Empty
        For Each folder In tokenFolders

            If String.IsNullOrEmpty(tmpFolder) Then
                tmpFolder = folder
            Else
                tmpFolder += "/"c + folder
            End If


            Dim racine As New RadTreeNode
            'nom
            racine.Text = objConvention.Titre
            'id 
            racine.Name = CStr(objConvention.DossierId)
            'ajouter dans le treeview
            trvFolders.Nodes.Add(racine)

            'expand si contient des enfants
            racine.Expanded = True
            ' Expanded is set before Selected, so the SelectedNodeChanged handler already sees an
            ' expanded node and does not reload it.
            racine.Selected = True

            ' Loads the full subtree at once; node Names hold folder ids as text, which
            ' PopulateParentNode parses back with CLng.
            PopulateParentNode(racine)
        Next

        functionCall = String.Empty
    End Sub

    ''' <summary>
    ''' Replaces the children of one node with the folders that GetParentListe returns for its id,
    ''' then recurses into each child, so one call loads the entire subtree below the node. Each
    ''' call opens its own session in a Using block, one per visited folder. The node's Name has to
    ''' be a numeric folder id, since it is converted with CLng.
    ''' </summary>
    Private Sub PopulateParentNode(parent As RadTreeNode)

        ' Each call, nested ones included, sets this marker back to empty when it finishes.
        functionCall = "PopulateTreeNode"

        ' Clearing first lets the method run again on a node already filled, as the lazy load on
        ' selection does, without duplicating its children.
        parent.Nodes.Clear()

        Dim idParent As Long = CLng(parent.Name)
        Dim objSession As DALSession = GEDEntite.DALFactory.OpenSession
        Dim objDossierParent As ObjetSysteme

        Using objSession

            objDossierParent = ObjetSysteme.GetObjet(idParent, objSession)

            'retrieve the list
            Dim objParam As New Parametres
            objParam.HideIMDFolderHomePage = False
            Dim dossierList As ParentListe = ObjetSysteme.GetParentListe(objSession, idParent, New List(Of Long), New List(Of Integer), New List(Of Long), True, True, objParam, False)

            'afficher les dossiers dans treeview
            If dossierList IsNot Nothing Then
                ' A Nothing list leaves the node without children; otherwise each entry becomes a
                ' child node named by its ID, titled, and showing its description as a tooltip.
                For Each dossier In dossierList

                    Dim enfant As New RadTreeNode
                    'id 
                    enfant.Name = CStr(dossier.ID)
                    'nom
                    enfant.Text = dossier.Titre
                    enfant.ToolTipText = dossier.description
                    'ajouter dans le treeview
                    parent.Nodes.Add(enfant)

                    'ajout du child dans le treeview
                    PopulateParentNode(enfant)
                Next
            End If
        End Using

        functionCall = String.Empty
    End Sub

    'for checking TreeView children (Alls) nodes after check a children (Need: click + all child nodes) 
    Private Sub CheckAllChildNodes(treeNode As RadTreeNode, nodeChecked As Boolean)
        ' Gives every descendant the parent's Checked state, depth first, and reaches
        ' grandchildren through the recursive call. Only descendants change here, and ancestors
        ' are left as they are.
        For Each node As RadTreeNode In treeNode.Nodes
            node.Checked = nodeChecked
            If node.Nodes.Count > 0 Then
                ' If the current node has child nodes, call the CheckAllChildNodes method recursively.

                Me.CheckAllChildNodes(node, nodeChecked)
            End If
        Next node
    End Sub

    Private Sub trvFolders_SelectedNodeChanged(sender As System.Object, e As Telerik.WinControls.UI.RadTreeViewEventArgs) Handles trvFolders.SelectedNodeChanged
        ' Lazy load on selection: a node that is collapsed when selected has its children reloaded
        ' from the store and is then expanded. The functionCall test skips this while a populate
        ' routine is running.
        If functionCall <> "PopulateTreeView" AndAlso functionCall <> "PopulateTreeNode" AndAlso Not e.Node.Expanded Then
            'charger les enfants (hé lazy-loading!)
            PopulateParentNode(e.Node)
            e.Node.Expand()
        End If
    End Sub

    Private Sub trvFolders_NodeCheckedChanged(sender As Object, e As Telerik.WinControls.UI.TreeNodeCheckedEventArgs) Handles trvFolders.NodeCheckedChanged
        ' Checking or unchecking a node applies the same state to its whole subtree, so checking a
        ' folder also selects all its subfolders for a selection export.
        CheckAllChildNodes(e.Node, e.Node.Checked)
    End Sub

#End Region

#Region "Bouton"

    Private Sub btnDest_Click(sender As Object, e As EventArgs) Handles btnDest.Click

        'init
        Dim folderdialog As New FolderBrowserDialog()
        If folderdialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' The trailing "\" lets pathDest be built by plain concatenation; a cancelled dialog
            ' leaves the previous destination in place.
            DestPath.Text = folderdialog.SelectedPath & "\"
        End If
    End Sub

    ''' <summary>
    ''' Full export of the selected convention. It validates the destination, builds and creates
    ''' pathDest, and resets the folder lists. It then takes one of two paths chosen by the
    ''' ExtractionConstellio setting: the folder-structured export or the flat, ID-named one.
    ''' </summary>
    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        lbl_mess_path_dest.Text = ""

        'Convention check
        If DestPath.Text = "" Then
            lbl_mess_path_dest.Text = My.Resources.frm_massiveExport_vb.mess_path
            ' Without a destination nothing is created, and the message label says why.
            Exit Sub
        Else
            ' The convention's displayed text, not its id, names the subfolder, so two runs on the
            ' same convention write into the same folder and the second run's items get "(n)"
            ' names on collision.
            pathDest = DestPath.Text + "Convention_" + cbxConvention.GetItemText(cbxConvention.SelectedItem) + "\"
        End If

        'Check le chemin
        Directory.CreateDirectory(pathDest)
        ' Clearing both lists together keeps them index-aligned and drops folders recorded by an
        ' earlier run, which would otherwise still match parent ids.
        idCodeClass.Clear()
        path.Clear()

        ' If ExtractionConstellio exige un WriterTodisk et un resultat different
        If ConfigurationManager.AppSettings.Item("ExtractionConstellio") = Nothing OrElse ConfigurationManager.AppSettings.Item("ExtractionConstellio") = "FALSE" Then
            'Crée les dossiers sur disque
            WriteDossierToDisk(objSession)

            'Export des courriels?
            If chkExportFichier.Checked = True AndAlso chkExportCourriel.Checked = True Then
                ' Both exporters read the idCodeClass and path entries filled by
                ' WriteDossierToDisk just above, so they have to run after it. Files go first,
                ' then emails, and each shows its own completion message. With neither box
                ' checked, only the folder tree is written.
                ExportFiles()
                ExportEmails()
            ElseIf chkExportFichier.Checked = True AndAlso chkExportCourriel.Checked = False Then
                ExportFiles()
            ElseIf chkExportFichier.Checked = False AndAlso chkExportCourriel.Checked = True Then
                ExportEmails()
            End If

            'delete?
            If chkDeleteEmptyFolders.Checked Then
                ' Pruning runs after both exports, so the only folders removed are those that
                ' received no file or email, directly or below them; pathDest itself is kept.
                DeleteEmptyFolder(pathDest)
            End If

        Else
            'Export des courriels?
            If chkExportFichier.Checked = True AndAlso chkExportCourriel.Checked = True Then
                ' In this mode no folder pass runs and the lists were just cleared, so both
                ' exporters write everything flat into pathDest under ID-based names, and the
                ' empty-folder option is not applied.
                ExportFilesConstellio()
                ExportEmailsConstellio()
            ElseIf chkExportFichier.Checked = True AndAlso chkExportCourriel.Checked = False Then
                ExportFilesConstellio()
            ElseIf chkExportFichier.Checked = False AndAlso chkExportCourriel.Checked = True Then
                ExportEmailsConstellio()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Depth first, with children handled before their parent: each subfolder is rid of its empty
    ''' descendants before its own check, so a chain of empty folders disappears in one call. For
    ''' example, with A\B\ where B holds nothing, B is deleted, then A has no files and no
    ''' subfolders and is deleted too. The startDir passed in is only scanned, never deleted.
    ''' </summary>
    Private Sub DeleteEmptyFolder(startDir As String)
        For Each d As String In Directory.GetDirectories(startDir)
            DeleteEmptyFolder(d)
            ' The non-recursive Delete is only reached when both the file count and the subfolder
            ' count were zero.
            If Directory.GetFiles(d).Length = 0 AndAlso Directory.GetDirectories(d).Length = 0 Then
                Directory.Delete(d, False)
            End If
        Next d
    End Sub


    ''' <summary>
    ''' Export limited to the checked tree nodes. Unlike btnStart_Click, it always uses the
    ''' folder-structured exporters, whatever the ExtractionConstellio setting says. It also needs
    ''' the tree loaded: with an empty tree, m_CheckedNodes stays empty and nothing is exported.
    ''' </summary>
    Private Sub btnStartSelection_Click(sender As System.Object, e As System.EventArgs) Handles btnStartSelection.Click

        lbl_mess_path_dest.Text = ""

        'Convention check
        If DestPath.Text = "" Then
            lbl_mess_path_dest.Text = My.Resources.frm_massiveExport_vb.mess_path
            Exit Sub
        Else
            pathDest = DestPath.Text + "Convention_" + cbxConvention.GetItemText(cbxConvention.SelectedItem) + "\"
        End If

        'récupérer les dossier séléctionnés
        m_CheckedNodes.Clear()
        ' Collected before the folder pass because WriteDossierToDiskSelection and both selection
        ' exporters iterate m_CheckedNodes; the pre-order walk puts each checked parent ahead of
        ' its checked children.
        GetCheckedNodes(trvFolders.Nodes)

        'Check le chemin
        Directory.CreateDirectory(pathDest)
        idCodeClass.Clear()
        path.Clear()

        'selection
        WriteDossierToDiskSelection(objSession)

        'Export des courriels?
        If chkExportFichier.Checked = True AndAlso chkExportCourriel.Checked = True Then
            ' The selection exporters also find target folders through idCodeClass and path, so
            ' they come after the selection folder pass.
            ExportFilesSelection()
            ExportEmailsSelection()
        ElseIf chkExportFichier.Checked = True AndAlso chkExportCourriel.Checked = False Then
            ExportFilesSelection()
        ElseIf chkExportFichier.Checked = False AndAlso chkExportCourriel.Checked = True Then
            ExportEmailsSelection()
        End If

        'delete?
        If chkDeleteEmptyFolders.Checked Then
            ' Same pruning as the full export, run after both exporters have written.
            DeleteEmptyFolder(pathDest)
        End If
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        'Ferme l'application
        Me.Close()
    End Sub
#End Region

#Region "Function"

    ''' <summary>
    ''' Copies the rest of inputStream, from its current position, into a file at pathfileName;
    ''' FileMode.Create overwrites a file of that name. Callers close inputStream themselves after
    ''' this returns.
    ''' </summary>
    Sub WriteFileToDisk(inputStream As Stream, pathfileName As String)

        Using outStream As New FileStream(pathfileName, FileMode.Create, FileAccess.Write)

            inputStream.CopyTo(outStream)
            outStream.Close()

        End Using
    End Sub

    ''' <summary>
    ''' Builds the metadata document written beside an exported file: an XML declaration, a prefixed
    ''' root, an INFOSGENERALES section of identity, classification, unit, version, date and author
    ''' fields, and a METADONNEES section with one META block per metadata instance. Every child
    ''' goes through Add_XmlElement, so blank values become a single space and "NULL" marks
    ''' container elements. It makes further store calls through objSession for the unit code, the
    ''' convention and the metadata list.
    ''' </summary>
    Private Function WriteFileXML(objFichier As Fichier, objSession As DALSession) As XmlDocument
        Dim xmlRoot As XmlElement
        Dim xmlEleSource As XmlElement
        Dim xmlns As String = String.Empty
        Dim valNom As String
        Dim tagNom As String
        Dim prefix As String = String.Empty

        'création du fichier xml
        Dim xmlDoc As XmlDocument = New XmlDocument

        'écriture du header
        Dim xmlDeclaration As XmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", "no")
        xmlDoc.AppendChild(xmlDeclaration)

        'écriture de la racine 
        xmlRoot = xmlDoc.CreateElement("alroto", "XMLRELEASE", "http://www.belnotor.com")
        ' Only the root carries the alroto prefix and namespace. The children are created with an
        ' empty namespace, so they are not in the root's namespace.
        xmlDoc.AppendChild(xmlRoot)

        'Section infos generale ############################################################################
        tagNom = "INFOSGENERALES"
        valNom = "NULL"
        ' Passing "NULL" creates the section element with no text; the element it returns is the
        ' parent of the fields below.
        xmlEleSource = Add_XmlElement(prefix, xmlDoc, xmlRoot, tagNom, valNom, xmlns)

        tagNom = "ASSOCIEAUFICHIER"
        ' The associated name is the current version's stored file name, not the disk name used
        ' for the export.
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, objFichier.VersionCourrante.NomFichier, xmlns)


        tagNom = "NOSEQ"
        valNom = objFichier.ID.ToString
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valNom, xmlns)

        tagNom = "NODOSSIER"
        Dim valeur As String = String.Empty
        ' Without a retention calendar the element gets the empty value, which Add_XmlElement
        ' writes as a single space.
        If objFichier.CalendrierConservation IsNot Nothing Then
            valeur = objFichier.CalendrierConservation.CalendrierCodeClassComplet
        End If
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valeur, xmlns)

        tagNom = "TITRE"
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, objFichier.Titre, xmlns)

        tagNom = "DESCRIPTION"
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, objFichier.description, xmlns)

        tagNom = "CODEUNITADM"
        valeur = String.Empty
        ' A unit id of 0 counts as no unit and skips the lookup; otherwise the unit is fetched
        ' only to read its Code.
        If objFichier.IdUniteAdministrative <> 0 Then
            valeur = UniteAdministrative.GetUniteAdministrative(objSession, objFichier.IdUniteAdministrative).Code
        End If
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valeur, xmlns)



        tagNom = "NBRMAXVERSIONS"
        valeur = String.Empty
        Dim nbrVersion As Integer
        ' The count written depends on the file. With CountVersion 0 it falls back to the
        ' convention's nbVersionMax, so a maximum of 5 gives "5"; with CountVersion 3 the element
        ' reads "3".
        If objFichier.CountVersion = 0 Then
            nbrVersion = Convention.GetConvention(objFichier.IdConvention, objSession).nbVersionMax
            valeur = nbrVersion.ToString
        Else
            nbrVersion = objFichier.CountVersion
            valeur = nbrVersion.ToString
        End If

        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valeur, xmlns)

        tagNom = "DATEDOCUMENT"
        valeur = String.Empty
        Dim dateDoc As DateTime
        ' MinValue marks an unset document date, which is written blank; a set date uses
        ' ToShortDateString, whose format follows the culture of the machine running the export.
        If objFichier.DateDuDocument > DateTime.MinValue Then
            dateDoc = objFichier.DateDuDocument
            valeur = dateDoc.ToShortDateString
        End If
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valeur, xmlns)


        tagNom = "CREELE"
        ' Creation and modification stamps are written through DateTime.ToString with no check,
        ' also culture-dependent, so an unset value appears as the minimum date's text rather than
        ' blank.
        dateDoc = objFichier.CreerLe
        valNom = dateDoc.ToString
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valNom, xmlns)

        tagNom = "CREEPAR"
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, objFichier.CreerPar, xmlns)

        tagNom = "MODIFIELE"
        dateDoc = objFichier.ModifieLe
        valNom = dateDoc.ToString
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valNom, xmlns)

        tagNom = "MODIFIEPAR"
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, objFichier.ModifiePar, xmlns)

        'métadonnee #######################################################################################
        tagNom = "METADONNEES"
        valNom = "NULL"
        Dim metaElement As XmlElement
        ' Second top-level section, appended to the root after INFOSGENERALES, so it follows it in
        ' the file.
        Dim xmlEleSourceSec2 As XmlElement = Add_XmlElement(prefix, xmlDoc, xmlRoot, tagNom, valNom, xmlns)

        Dim instancesMeta As InstanceMetadonneeList
        ' Metadata instances are fetched by the file's ID, and each becomes a META element with
        ' NOM, VALEUR and INDICE children.
        instancesMeta = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, objFichier.ID)

        Dim index As Integer = 1
        For Each meta As InstanceMetadonnee In instancesMeta

            tagNom = "META"
            valNom = "NULL"
            metaElement = Add_XmlElement(prefix, xmlDoc, xmlEleSourceSec2, tagNom, valNom, xmlns)

            tagNom = "NOM"
            Add_XmlElement(prefix, xmlDoc, metaElement, tagNom, meta.Nom, xmlns)


            tagNom = "VALEUR"
            Add_XmlElement(prefix, xmlDoc, metaElement, tagNom, meta.Valeur, xmlns)

            tagNom = "INDICE"
            valNom = index.ToString
            ' INDICE is the 1-based position in the fetched list, so the third instance gets "3";
            ' it is not read from the metadata itself.
            Add_XmlElement(prefix, xmlDoc, metaElement, tagNom, valNom, xmlns)

            index += 1
        Next

        'Retourne l'instance du fichier 
        Return xmlDoc
    End Function

    ''' <summary>
    ''' Email counterpart of WriteFileXML, with the same root and sections. ASSOCIEAUFICHIER carries
    ''' the email's Filename and there is no NBRMAXVERSIONS element. Everything else follows the
    ''' same rules, including the culture-dependent dates and the metadata loop keyed by the email
    ''' ID.
    ''' </summary>
    Private Function WriteEmailXML(objEmail As Email, objSession As DALSession) As XmlDocument
        Dim xmlRoot As XmlElement
        Dim xmlEleSource As XmlElement
        Dim xmlns As String = String.Empty
        Dim valNom As String
        Dim tagNom As String
        Dim prefix As String = String.Empty

        'création du fichier xml
        Dim xmlDoc As XmlDocument = New XmlDocument

        'écriture du header
        Dim xmlDeclaration As XmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "utf-8", "no")
        xmlDoc.AppendChild(xmlDeclaration)

        'écriture de la racine 
        xmlRoot = xmlDoc.CreateElement("alroto", "XMLRELEASE", "http://www.belnotor.com")
        xmlDoc.AppendChild(xmlRoot)

        'Section infos generale ############################################################################
        tagNom = "INFOSGENERALES"
        valNom = "NULL"
        xmlEleSource = Add_XmlElement(prefix, xmlDoc, xmlRoot, tagNom, valNom, xmlns)

        tagNom = "ASSOCIEAUFICHIER"
        valNom = objEmail.Filename
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valNom, xmlns)


        tagNom = "NOSEQ"
        valNom = objEmail.ID.ToString
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valNom, xmlns)

        tagNom = "NODOSSIER"
        Dim valeur As String = String.Empty
        If objEmail.CalendrierConservation IsNot Nothing Then
            valeur = objEmail.CalendrierConservation.CalendrierCodeClassComplet
        End If
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valeur, xmlns)

        tagNom = "TITRE"
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, objEmail.Titre, xmlns)

        tagNom = "DESCRIPTION"
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, objEmail.description, xmlns)

        tagNom = "CODEUNITADM"
        valeur = String.Empty
        If objEmail.IdUniteAdministrative <> 0 Then
            valeur = UniteAdministrative.GetUniteAdministrative(objSession, objEmail.IdUniteAdministrative).Code
        End If
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valeur, xmlns)

        tagNom = "DATEDOCUMENT"
        valeur = String.Empty
        Dim dateDoc As DateTime
        If objEmail.DateDuDocument > DateTime.MinValue Then
            dateDoc = objEmail.DateDuDocument
            valeur = dateDoc.ToShortDateString
        End If
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valeur, xmlns)


        tagNom = "CREELE"
        dateDoc = objEmail.CreerLe
        valNom = dateDoc.ToString
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valNom, xmlns)

        tagNom = "CREEPAR"
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, objEmail.CreerPar, xmlns)

        tagNom = "MODIFIELE"
        dateDoc = objEmail.ModifieLe
        valNom = dateDoc.ToString
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, valNom, xmlns)

        tagNom = "MODIFIEPAR"
        Add_XmlElement(prefix, xmlDoc, xmlEleSource, tagNom, objEmail.ModifiePar, xmlns)

        'métadonnee #######################################################################################
        tagNom = "METADONNEES"
        valNom = "NULL"
        Dim metaElement As XmlElement
        Dim xmlEleSourceSec2 As XmlElement = Add_XmlElement(prefix, xmlDoc, xmlRoot, tagNom, valNom, xmlns)

        Dim instancesMeta As InstanceMetadonneeList
        instancesMeta = InstanceMetadonneeList.GetInstanceMetadonneeList(objSession, objEmail.ID)

        Dim index As Integer = 1
        For Each meta As InstanceMetadonnee In instancesMeta

            tagNom = "META"
            valNom = "NULL"
            metaElement = Add_XmlElement(prefix, xmlDoc, xmlEleSourceSec2, tagNom, valNom, xmlns)

            tagNom = "NOM"
            Add_XmlElement(prefix, xmlDoc, metaElement, tagNom, meta.Nom, xmlns)


            tagNom = "VALEUR"
            Add_XmlElement(prefix, xmlDoc, metaElement, tagNom, meta.Valeur, xmlns)

            tagNom = "INDICE"
            valNom = index.ToString
            Add_XmlElement(prefix, xmlDoc, metaElement, tagNom, valNom, xmlns)

            index += 1
        Next

        'Retourne l'instance du courriel 
        Return xmlDoc
    End Function

    ''' <summary>
    ''' Creates an element in the given prefix and namespace, both empty in every call here, fills
    ''' its text by one rule, appends it under xmlEleSource and returns it so callers can nest
    ''' further. The rule: "NULL" leaves the element without text, a value that is Nothing, empty or
    ''' only spaces becomes a single space, and anything else is written as it is. VB's Trim returns
    ''' an empty string for Nothing, and Nothing compares equal to "", so a missing description
    ''' yields " " rather than an exception.
    ''' </summary>
    Private Function Add_XmlElement(ByRef prefix As String, ByRef xmlDoc As XmlDocument, ByRef xmlEleSource As XmlElement, ByRef section As String, ByRef val As String, ByRef xmlns As String) As XmlElement
        Dim xmlEle As XmlElement = xmlDoc.CreateElement(prefix, section, xmlns)

        ' A value that is exactly "NULL" can never be exported as text, because it is read as the
        ' container marker.
        If val <> "NULL" AndAlso Not String.IsNullOrEmpty(Trim(val)) Then
            xmlEle.InnerText = val
        ElseIf val <> "NULL" AndAlso String.IsNullOrEmpty(Trim(val)) Then
            ' The single space gives the element a text child, so it is written as an opening and
            ' closing tag pair instead of an empty-element tag.
            xmlEle.InnerText = " "
        End If

        xmlEleSource.AppendChild(xmlEle)

        Return xmlEle
    End Function

    ''' <summary>
    ''' The tree belongs to the previous convention, so it is emptied; until the tree is reloaded, a
    ''' selection export finds no checked nodes. The unit list is not refreshed here but by the
    ''' reload button.
    ''' </summary>
    Private Sub cbxConvention_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cbxConvention.SelectedIndexChanged
        'Clearing de l'ancien treeview
        trvFolders.Nodes.Clear()
    End Sub


#End Region

#Region "Export Document"

    'Export les dossiers
    Private Sub WriteDossierToDisk(objSession As DALSession)

        ' Creates a disk folder for each folder of the convention and records it in idCodeClass
        ' and path. A folder is created only when its parent is the convention root or was
        ' recorded earlier in the list. This relies on GetDossierListByConvention listing parents
        ' before their children; any other folder is skipped.
        'récupère les dossiers ?
        Dim dossiers As DossierList = Dossier.GetDossierListByConvention(CLng(cbxConvention.SelectedValue), objSession)
        ' The first entry of the returned list is dropped before the loop, so it never gets a disk
        ' folder or a place in idCodeClass.
        dossiers.RemoveAt(0)

        'récupère l'id racine de la convention
        Dim convention As Convention = Convention.GetConvention(CLng(cbxConvention.SelectedValue), objSession)

        ' Example: with convention root id 10, folder 11 "Admin" under 10 and folder 12 "Paie"
        ' under 11, path receives "Admin\" and then "Admin\Paie\", and pathDest plus each of these
        ' is created.
        For Each dossier In dossiers

            'check si c'est un dossier racine
            If dossier.IDParent = convention.DossierId AndAlso dossier.Titre <> "root" Then

                idCodeClass.Add(dossier.ID)
                ' Decoding before cleaning lets encoded reserved characters be removed too: "A
                ' &lt;B&gt;" becomes "A <B>", then "A B".
                dossier.Titre = HttpUtility.HtmlDecode(dossier.Titre)
                ' removeInvalidChar takes the title ByRef; when a property is passed, VB copies
                ' the cleaned value back into dossier.Titre after the call.
                Me.removeInvalidChar(dossier.Titre)
                ' With the class-code option, DossierGID folders are named after their full
                ' classification code. The code replaces the cleaned title, so it does not itself
                ' pass through removeInvalidChar.
                If Me.chkCodeClassExport.Checked = True Then
                    If dossier.Type = GEDObjetTypes.DossierGID Then
                        dossier.Titre = dossier.CalendrierConservation.CalendrierCodeClassComplet
                    End If
                End If

                ' Each name segment is cut to 240 characters before "\" is added, so a
                ' 300-character title keeps its first 240 characters; only segments are capped,
                ' not the full path.
                If dossier.Titre.Length > 240 Then
                    path.Add(dossier.Titre.Substring(0, 240) & "\")
                Else
                    path.Add(dossier.Titre & "\")
                End If

                ' path(path.Count - 1) is the entry just added, matching the id appended to
                ' idCodeClass above.
                strPath = pathDest + path(path.Count - 1)

                Pri.LongPath.Directory.CreateDirectory(strPath)

            Else
                ' IndexOf returns the first recorded match or -1. It gives -1 when the parent came
                ' later in the list, was the dropped first entry, or was itself skipped. Such a
                ' folder is left out, and so, by the same test, are all its descendants.
                Dim indexParent As Integer = idCodeClass.IndexOf(dossier.IDParent)
                If indexParent <> -1 Then

                    idCodeClass.Add(dossier.ID)
                    dossier.Titre = HttpUtility.HtmlDecode(dossier.Titre)
                    Me.removeInvalidChar(dossier.Titre)
                    If Me.chkCodeClassExport.Checked = True Then
                        If dossier.Type = GEDObjetTypes.DossierGID Then
                            dossier.Titre = dossier.CalendrierConservation.CalendrierCodeClassComplet
                        End If
                    End If
                    If dossier.Titre.Length > 240 Then
                        path.Add(path(indexParent) & dossier.Titre.Substring(0, 240) & "\")
                    Else
                        path.Add(path(indexParent) & dossier.Titre & "\")
                    End If

                    strPath = pathDest + path(path.Count - 1)

                    Pri.LongPath.Directory.CreateDirectory(strPath)
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Recreates on disk the folders of the checked nodes only, plus any ancestors needed to place
    ''' them. For each node the folder is fetched and one of three cases applies: it sits directly
    ''' under the convention root, it sits under a parent already recorded, or it sits under a chain
    ''' of ancestors, which are recorded here first, top down, through GetDossierParentList. Any
    ''' exception for a node is logged with the folder title, and the loop moves on.
    ''' </summary>
    Private Sub WriteDossierToDiskSelection(objSession As DALSession)

        Dim objDossierDAL As IDossierDAL = CType(GEDEntite.DALFactory.GetDAL(objSession, "dossier"), IDossierDAL)


        Dim uneConvention As Convention = Convention.GetConvention(CLng(cbxConvention.SelectedValue), objSession)

        For Each node As RadTreeNode In m_CheckedNodes
            'récupère les dossiers
            Dim dossier As Dossier
            Try
                dossier = objDossierDAL.GetDossier(CLng(node.Name))

                ' The convention's own root node is skipped and never gets a folder; files placed
                ' directly in it find no recorded parent later and are written into pathDest.
                If CDbl(node.Name) <> uneConvention.DossierId Then

                    'check si c'est un dossier racine
                    If dossier.IDParent = uneConvention.DossierId Then

                        idCodeClass.Add(dossier.ID)
                        dossier.Titre = HttpUtility.HtmlDecode(dossier.Titre)
                        Me.removeInvalidChar(dossier.Titre)
                        If Me.chkCodeClassExport.Checked = True Then
                            If dossier.Type = GEDObjetTypes.DossierGID Then
                                dossier.Titre = dossier.CalendrierConservation.CalendrierCodeClassComplet
                            End If
                        End If
                        If dossier.Titre.Length > 240 Then
                            path.Add(dossier.Titre.Substring(0, 240) & "\")
                        Else
                            path.Add(dossier.Titre & "\")
                        End If

                        strPath = pathDest + path(path.Count - 1)

                        Pri.LongPath.Directory.CreateDirectory(strPath)

                        ' Each created folder is logged at debug level with its full path.
                        m_logger.Debug("Création du dossier : " + strPath)

                    Else
                        ' Checked children follow their checked parent in m_CheckedNodes, so a
                        ' checked parent is normally found here already.
                        Dim indexParent As Integer = idCodeClass.IndexOf(dossier.IDParent)

                        If indexParent <> -1 Then

                            idCodeClass.Add(dossier.ID)
                            dossier.Titre = HttpUtility.HtmlDecode(dossier.Titre)
                            Me.removeInvalidChar(dossier.Titre)
                            If Me.chkCodeClassExport.Checked = True Then
                                If dossier.Type = GEDObjetTypes.DossierGID Then
                                    dossier.Titre = dossier.CalendrierConservation.CalendrierCodeClassComplet
                                End If
                            End If
                            If dossier.Titre.Length > 240 Then
                                path.Add(path(indexParent) & dossier.Titre.Substring(0, 240) & "\")
                            Else
                                path.Add(path(indexParent) & dossier.Titre & "\")
                            End If

                            strPath = pathDest + path(path.Count - 1)

                            Pri.LongPath.Directory.CreateDirectory(strPath)

                            m_logger.Debug("Création du dossier : " + strPath)
                        Else
                            'Construire le path de changement
                            Dim dossierParents As DossierList = GetDossierParentList(dossier.IDParent, objSession)
                            ' GetDossierParentList lists the nearest ancestor first, so walking it
                            ' backwards handles the topmost ancestor first and records each
                            ' ancestor's own parent before it. Example: checked folder 14 with
                            ' parents 13, 12 and 10 gives the list 13, 12, 10, and the loop visits
                            ' 10, 12, 13. Entries titled "root" are skipped.
                            For i As Integer = dossierParents.Count - 1 To 0 Step -1

                                'quand on arrive au dossier root on s'arrete
                                If dossierParents(i).Titre <> "root" Then
                                    ' Ancestors already recorded, for instance by an earlier
                                    ' checked node, are not created again.
                                    Dim indexAncetre As Integer = idCodeClass.IndexOf(dossierParents(i).ID)

                                    If indexAncetre = -1 Then

                                        idCodeClass.Add(dossierParents(i).ID)
                                        ' The index is taken right after the id is added, so
                                        ' path(indexNouvelAncetre) below is the path entry added
                                        ' for this same ancestor.
                                        Dim indexNouvelAncetre As Integer = idCodeClass.Count - 1 'trouve l'index du nouvelle element
                                        dossierParents(i).Titre = HttpUtility.HtmlDecode(dossierParents(i).Titre)
                                        Me.removeInvalidChar(dossierParents(i).Titre)
                                        If Me.chkCodeClassExport.Checked = True Then
                                            If dossierParents(i).Type = GEDObjetTypes.DossierGID Then
                                                dossierParents(i).Titre = dossierParents(i).CalendrierConservation.CalendrierCodeClassComplet
                                            End If
                                        End If
                                        ' An ancestor goes under its own parent's path, or at the top when
                                        ' its parent is the convention root.
                                        Dim indexParentAncetre As Integer = idCodeClass.IndexOf(dossierParents(i).IDParent)
                                        ' An ancestor whose parent is not recorded becomes a
                                        ' top-level folder directly under pathDest.
                                        If indexParentAncetre = -1 Then
                                            If dossierParents(i).Titre.Length > 240 Then
                                                path.Add(dossierParents(i).Titre.Substring(0, 240) & "\")
                                            Else
                                                path.Add(dossierParents(i).Titre & "\")
                                            End If
                                        Else
                                            If dossierParents(i).Titre.Length > 240 Then
                                                path.Add(path(indexParentAncetre) & dossierParents(i).Titre.Substring(0, 240) & "\")
                                            Else
                                                path.Add(path(indexParentAncetre) & dossierParents(i).Titre & "\")
                                            End If
                                        End If

                                        strPath = pathDest + path(indexNouvelAncetre)
                                        Pri.LongPath.Directory.CreateDirectory(strPath)

                                        m_logger.Debug("Création du dossier : " + strPath)

                                    End If
                                End If
                            Next

                            idCodeClass.Add(dossier.ID)
                            dossier.Titre = HttpUtility.HtmlDecode(dossier.Titre)
                            Me.removeInvalidChar(dossier.Titre)
                            If Me.chkCodeClassExport.Checked = True Then
                                If dossier.Type = GEDObjetTypes.DossierGID Then
                                    dossier.Titre = dossier.CalendrierConservation.CalendrierCodeClassComplet
                                End If
                            End If
                            ' With exactly one path entry, the folder goes under that entry;
                            ' otherwise it goes under its parent's recorded path, found again with
                            ' IndexOf. For example, a folder whose only created ancestor is
                            ' "Admin\" is placed at "Admin\<title>\".
                            If path.Count = 1 Then

                                If dossier.Titre.Length > 240 Then
                                    path.Add(path(0) & dossier.Titre.Substring(0, 240) & "\")
                                Else
                                    path.Add(path(0) & dossier.Titre & "\")
                                End If
                            Else
                                If dossier.Titre.Length > 240 Then
                                    path.Add(path(idCodeClass.IndexOf(dossier.IDParent)) & dossier.Titre.Substring(0, 240) & "\")
                                Else
                                    path.Add(path(idCodeClass.IndexOf(dossier.IDParent)) & dossier.Titre & "\")
                                End If
                            End If

                            strPath = pathDest + path(path.Count - 1)
                            Pri.LongPath.Directory.CreateDirectory(strPath)

                            m_logger.Debug("Création du dossier : " + strPath)
                        End If
                    End If
                End If
            Catch ex As Exception

                ' The log names the folder's title when the folder was fetched, or an empty title
                ' otherwise; the node id is not part of the message.
                m_logger.Error("Erreur lors de la création du dossier sur disque Titre: " & If(dossier IsNot Nothing, dossier.Titre, String.Empty), ex)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Walks up the folder hierarchy from idParent, adding each folder to the list, nearest first,
    ''' until a parent id of 0 is reached. For example, 13 with parent 12, 12 with parent 10 and 10
    ''' with parent 0 yield 13, 12, 10. A fetch that returns Nothing is still added to the list and
    ''' ends the walk, and an idParent of 0 from the start returns an empty list.
    ''' </summary>
    Private Function GetDossierParentList(idParent As Long, objSession As DALSession) As DossierList

        Dim dossiers As New DossierList

        Do While idParent <> 0

            Dim dossier As Dossier = Dossier.GetDossier(idParent, objSession)
            dossiers.Add(dossier)

            If dossier IsNot Nothing Then
                idParent = dossier.IDParent
            Else
                idParent = 0
            End If
        Loop

        Return dossiers

    End Function

    'Export les fichiers existant et courriels
    Private Sub ExportFiles()

        'init
        Dim iDocument As IDocumentDAL = Nothing
        ' Full, folder-structured file export. It fetches the ids of the convention's files,
        ' filtered by the unit and state combos, and loads each file. It gathers one stream per
        ' version to write: every version when chkVersionFichier is checked, otherwise the current
        ' one. It then re-reads the file to skip deleted ones, picks the folder recorded for the
        ' file's IDParent, optionally writes the XML sidecar, and writes each stream under a
        ' collision-free name. Each file runs in its own Try, so a failure is logged with its id
        ' and the loop goes on.
        Dim listIDFichier As List(Of Long)
        Dim filesStream As List(Of Stream)
        Dim filesName As List(Of String)
        Dim diskFileName As String = String.Empty
        Dim fileExt As String
        Dim fileName As String
        Dim objFichier As Fichier
        Dim objVersionList As VersionFichierList

        Dim pathFolder As String = String.Empty

        objVersionList = New VersionFichierList

        ' recuperer l'instance du DAL de la classe VersionFichier 
        iDocument = CType(GEDEntite.DALFactory.GetDAL(objSession, "document"), IDocumentDAL)

        'Récupère l'ID de tous les fichiers actifs
        listIDFichier = ObjetSysteme.FetchIndexableObjectsFromConventionExportMassif(CLng(cbxConvention.SelectedValue), objSession, "2", New DateTime(), New DateTime(), New DateTime(), New DateTime(), Nothing, Nothing, Nothing, Nothing, CLng(cbxUnitAdm.SelectedValue), cbxEtat.SelectedValue)

        ' A Nothing result skips the loop, but the completion message below still appears.
        If listIDFichier IsNot Nothing Then

            ' Maximum is the item count and Value is set to the index before each item, so the bar
            ' shows Count - 1 during the last item and is reset to 0 after the message.
            ToolStripProgressBar1.Maximum = listIDFichier.Count
            ToolStripProgressBar1.Step = 1

            For index As Long = 0 To listIDFichier.Count - 1

                ToolStripProgressBar1.Value = index
                ' DoEvents lets the window repaint and handle input during this loop, which runs
                ' on the UI thread.
                Application.DoEvents()

                'Aller chercher l'objet fichier existant
                If listIDFichier(index) <> 0 Then

                    Try
                        ' objFichierCourant supplies the names, streams and XML; the second fetch
                        ' below only decides whether anything is written.
                        Dim objFichierCourant As Fichier = Fichier.GetFichier(listIDFichier(index), objSession)

                        'Array filesStream, fileName contenant les fichiers à extraire ou créer
                        filesStream = New List(Of Stream)
                        filesName = New List(Of String)

                        'Initialiser sur la base que c'est un fichier électronique, ensuite si c'est un courriel il va prendre la bonne extension dynamiquement.
                        fileExt = objFichierCourant.VersionCourrante.NomFichier.Substring(objFichierCourant.VersionCourrante.NomFichier.LastIndexOf("."), objFichierCourant.VersionCourrante.NomFichier.Length - objFichierCourant.VersionCourrante.NomFichier.LastIndexOf("."))

                        ' The base name is the current version's file name without its last
                        ' extension, plus " - ID<id>". For example, "Rapport.v2.pdf" with id 55
                        ' gives fileExt ".pdf", fileName "Rapport.v2 - ID55" and diskFileName
                        ' "Rapport.v2 - ID55.pdf". A name with no "." makes LastIndexOf return -1,
                        ' the Substring call throws, and the file is logged as failed.
                        fileName = objFichierCourant.VersionCourrante.NomFichier.Substring(0, objFichierCourant.VersionCourrante.NomFichier.Length - fileExt.Length) + " - ID" + listIDFichier(index).ToString()

                        diskFileName = fileName + fileExt
                        ' The cleaned diskFileName is the name handed to InsertDocumentProperty
                        ' and used for the XML sidecar; the write loop below builds its names from
                        ' fileName.
                        removeInvalidChar(diskFileName)

                        'Récupère la liste des versions de fichier
                        If chkVersionFichier.Checked = True Then
                            ' objVersionList is kept for the write loop, where objVersionList(i)
                            ' supplies the version number of the i-th stream; streams and names
                            ' are added in the same order as the versions.
                            objVersionList = iDocument.FetchListeVersionsFichier(listIDFichier(index), False)

                            'Ajouter les fichiers à extraire dans la liste filesStream
                            For Each verFichier As VersionFichier In objVersionList
                                ' A non-zero IdRawData means the bytes are stored in the database;
                                ' otherwise the version is read from disk by its unique file name.
                                If verFichier.IdRawData <> 0 Then

                                    Dim objDataFichier As New DataFichier
                                    objDataFichier = objDataFichier.Get(objSession, verFichier.IdRawData)

                                    ' The stored bytes go through InsertDocumentProperty together
                                    ' with the cleaned disk name, the file id and a fresh
                                    ' temporary path from GetTempFileName, and the stream it
                                    ' returns is what gets written.
                                    filesStream.Add(New GALMEZA.ConversionWithAspose.ConversionWithAspose().InsertDocumentProperty(objDataFichier.Data, diskFileName, verFichier.IdFichier, String.Empty, System.IO.Path.GetTempFileName()))
                                    filesName.Add(verFichier.NomFichier)

                                Else
                                    'Fichier = sur disque
                                    filesStream.Add(AlroToUtils.ReadFileFromDisk(verFichier.NomFichierUnique))
                                    filesName.Add(verFichier.NomFichier)
                                End If

                            Next
                        Else
                            If objFichierCourant.VersionCourrante.IdRawData <> 0 Then

                                Dim objDataFichier As New DataFichier
                                objDataFichier = objDataFichier.Get(objSession, objFichierCourant.VersionCourrante.IdRawData)

                                filesStream.Add(New GALMEZA.ConversionWithAspose.ConversionWithAspose().InsertDocumentProperty(objDataFichier.Data, diskFileName, objFichierCourant.VersionCourrante.IdFichier, String.Empty, System.IO.Path.GetTempFileName()))
                                filesName.Add(objFichierCourant.VersionCourrante.NomFichier)

                            Else
                                'Fichier = sur disque
                                filesStream.Add(AlroToUtils.ReadFileFromDisk(objFichierCourant.VersionCourrante.NomFichierUnique))
                                filesName.Add(objFichierCourant.VersionCourrante.NomFichier)
                            End If
                        End If

                        'Écriture des fichiers sur disques si id objet racine n'est pas supprimé
                        Try
                            ' If this re-fetch throws, the file is treated as missing. A Supprime
                            ' value of "O" also skips writing, and neither case produces output or
                            ' a log entry.
                            objFichier = Fichier.GetFichier(listIDFichier(index), objSession)
                        Catch ex As Exception
                            objFichier = Nothing
                        End Try

                        If objFichier IsNot Nothing AndAlso objFichier.Supprime <> "O" Then
                            'Controls pour travailler avec/sans codeclass

                            Dim idx As Long = 0
                            pathFolder = String.Empty

                            ' Linear search over the recorded ids, where idx points into path
                            ' because both lists are index-aligned. With no match, the file goes
                            ' into pathDest itself, which is where files of folders skipped by the
                            ' folder pass end up.
                            For Each id In idCodeClass
                                If id = objFichier.IDParent Then
                                    pathFolder = pathDest + Me.path(idx)
                                    Exit For
                                End If

                                idx += 1
                            Next

                            If String.IsNullOrEmpty(pathFolder) Then
                                pathFolder = pathDest
                            End If

                            ' The sidecar is named from diskFileName before the write loop, for
                            ' example "Rapport.v2 - ID55.pdf.xml". An existing sidecar of that
                            ' name is deleted and rewritten, and the name does not follow the
                            ' version or "(n)" suffixes added below.
                            If chkMeta.Checked Then
                                Dim XMLPath As String = pathFolder + diskFileName + ".xml"

                                If File.Exists(XMLPath) Then
                                    File.Delete(XMLPath)
                                End If

                                Dim fileXml As XmlDocument = WriteFileXML(objFichierCourant, objSession)
                                ' Written through an XmlTextWriter in UTF-8 with two-space
                                ' indentation; Close flushes and releases the file.
                                Dim xtWriter As New XmlTextWriter(XMLPath, System.Text.Encoding.UTF8)
                                xtWriter.Formatting = Formatting.Indented
                                xtWriter.Indentation = 2
                                fileXml.Save(xtWriter)
                                xtWriter.Close()
                            End If

                            Dim i As Integer = 0
                            For Each fileStream As Stream In filesStream

                                'Preparation des fichiers si version fichier 
                                fileExt = "." & AlroToUtils.GetExtension(filesName(i))

                                ' The extension comes from each version's own stored name, as the
                                ' AlroToUtils.GetExtension result prefixed with ".". With versions
                                ' the name becomes, for example, "Rapport.v2 - ID55 Version
                                ' 2.docx".
                                If chkVersionFichier.Checked Then
                                    diskFileName = fileName + " Version " + objVersionList(i).NumeroVersion.ToString + fileExt
                                Else
                                    diskFileName = fileName + fileExt
                                End If


                                'Vérifie si le fichier physique existe déjà.
                                If (File.Exists(pathFolder + diskFileName) = True) Then

                                    'Boucle pour avoir un chemin de fichier non utilisé; max(x)
                                    Dim compteur As Integer = 1
                                    ' Collision handling inserts "(n)" after the base name and
                                    ' before any version text, counting up from 1 until the name
                                    ' is free. For example, if "Rapport - ID55.pdf" and "Rapport -
                                    ' ID55(1).pdf" both exist, the file is written as "Rapport -
                                    ' ID55(2).pdf".
                                    Dim newName As String = String.Empty

                                    If chkVersionFichier.Checked Then
                                        newName = fileName + "(" + compteur.ToString + ")" + " Version " + objVersionList(i).NumeroVersion.ToString + fileExt
                                    Else
                                        newName = fileName + "(" + compteur.ToString + ")" + fileExt
                                    End If

                                    While File.Exists(pathFolder + newName)

                                        compteur += 1

                                        If chkVersionFichier.Checked Then
                                            newName = fileName + "(" + compteur.ToString + ")" + " Version " + objVersionList(i).NumeroVersion.ToString + fileExt
                                        Else
                                            newName = fileName + "(" + compteur.ToString + ")" + fileExt
                                        End If
                                    End While
                                    diskFileName = newName
                                End If

                                'Écrit le fichier E/F
                                WriteFileToDisk(fileStream, pathFolder + diskFileName)

                                ' Each stream is closed right after it has been copied.
                                fileStream.Close()
                                i += 1
                            Next

                        End If

                    Catch ex As Exception

                        ' Only the id and the exception are logged; the user sees no per-item
                        ' error, just the final message.
                        m_logger.Error("Erreur lors de l'exportation du fichier ID: " + listIDFichier(index).ToString, ex)

                    End Try

                End If
            Next

        End If

        ' Shown on every run, including when the id list was Nothing or some items failed.
        MessageBox.Show(My.Resources.frm_massiveExport_vb.mess_finish_files, "Succès", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ToolStripProgressBar1.Value = 0

    End Sub

    ''' <summary>
    ''' Flat export used when ExtractionConstellio is enabled. Unlike ExportFiles, it always exports
    ''' every version whatever chkVersionFichier says, and it names files "ID&lt;id&gt; Version
    ''' &lt;n&gt;&lt;ext&gt;" with no title. All files go straight into pathDest with no folder
    ''' lookup, and no XML sidecar is written. For example, version 1 of file 55 stored as "a.pdf"
    ''' becomes "ID55 Version 1.pdf".
    ''' </summary>
    Private Sub ExportFilesConstellio()

        'init
        Dim iDocument As IDocumentDAL = Nothing
        Dim listIDFichier As List(Of Long)
        Dim filesStream As List(Of Stream)
        Dim filesName As List(Of String)
        Dim diskFileName As String = String.Empty
        Dim fileExt As String
        Dim fileName As String
        Dim objFichier As Fichier
        Dim objVersionList As VersionFichierList

        Dim pathFolder As String = String.Empty

        objVersionList = New VersionFichierList

        ' recuperer l'instance du DAL de la classe Document 
        iDocument = CType(GEDEntite.DALFactory.GetDAL(objSession, "document"), IDocumentDAL)

        'Récupère l'ID de tous les fichiers actifs
        listIDFichier = ObjetSysteme.FetchIndexableObjectsFromConventionExportMassif(CLng(cbxConvention.SelectedValue), objSession, "2", New DateTime(), New DateTime(), New DateTime(), New DateTime(), Nothing, Nothing, Nothing, Nothing, CLng(cbxUnitAdm.SelectedValue), cbxEtat.SelectedValue)

        If listIDFichier IsNot Nothing Then

            ToolStripProgressBar1.Maximum = listIDFichier.Count
            ToolStripProgressBar1.Step = 1

            For index As Long = 0 To listIDFichier.Count - 1

                ToolStripProgressBar1.Value = index
                Application.DoEvents()

                'Aller chercher l'objet fichier existant
                If listIDFichier(index) <> 0 Then

                    Try
                        ' Here objFichier supplies the names and is then overwritten by the
                        ' re-fetch below.
                        objFichier = Fichier.GetFichier(listIDFichier(index), objSession)

                        'Array filesStream, fileName contenant les fichiers à extraire ou créer
                        filesStream = New List(Of Stream)
                        filesName = New List(Of String)

                        'Initialiser sur la base que c'est un fichier électronique, ensuite si c'est un courriel il va prendre la bonne extension dynamiquement.
                        fileExt = objFichier.VersionCourrante.NomFichier.Substring(objFichier.VersionCourrante.NomFichier.LastIndexOf("."), objFichier.VersionCourrante.NomFichier.Length - objFichier.VersionCourrante.NomFichier.LastIndexOf("."))

                        ' The title is left out of the name, so only the id identifies the file on
                        ' disk.
                        fileName = "ID" + listIDFichier(index).ToString()

                        diskFileName = fileName + fileExt
                        removeInvalidChar(diskFileName)

                        'Récupère la liste des versions de fichier
                        objVersionList = iDocument.FetchListeVersionsFichier(listIDFichier(index), False)

                        'Ajouter les fichiers à extraire dans la liste filesStream
                        For Each verFichier As VersionFichier In objVersionList
                            If verFichier.IdRawData <> 0 Then

                                Dim objDataFichier As New DataFichier
                                objDataFichier = objDataFichier.Get(objSession, verFichier.IdRawData)

                                filesStream.Add(New GALMEZA.ConversionWithAspose.ConversionWithAspose().InsertDocumentProperty(objDataFichier.Data, diskFileName, verFichier.IdFichier, String.Empty, System.IO.Path.GetTempFileName()))
                                filesName.Add(verFichier.NomFichier)

                            Else
                                'Fichier = sur disque
                                filesStream.Add(AlroToUtils.ReadFileFromDisk(verFichier.NomFichierUnique))
                                filesName.Add(verFichier.NomFichier)
                            End If

                        Next

                        'Écriture des fichiers sur disques si id objet racine n'est pas supprimé
                        Try
                            ' As in ExportFiles, a failing re-fetch or a Supprime of "O" skips
                            ' writing without a log entry.
                            objFichier = Fichier.GetFichier(listIDFichier(index), objSession)
                        Catch ex As Exception
                            objFichier = Nothing
                        End Try

                        If objFichier IsNot Nothing AndAlso objFichier.Supprime <> "O" Then

                            ' The destination is always pathDest; idCodeClass and path are not
                            ' consulted in this mode.
                            pathFolder = pathDest

                            Dim j As Integer = 0
                            For Each fileStream As Stream In filesStream

                                'Preparation des fichiers si version fichier 
                                fileExt = "." & AlroToUtils.GetExtension(filesName(j))

                                ' Since objVersionList holds every version here, each disk name
                                ' includes its version number.
                                diskFileName = fileName + " Version " + objVersionList(j).NumeroVersion.ToString + fileExt

                                'Vérifie si le fichier physique existe déjà.
                                If (File.Exists(pathFolder + diskFileName) = True) Then

                                    'Boucle pour avoir un chemin de fichier non utilisé; max(x)
                                    Dim compteur As Integer = 1
                                    Dim newName As String = String.Empty

                                    ' Collision names insert "(n)" before " Version", for example
                                    ' "ID55(1) Version 1.pdf".
                                    newName = fileName + "(" + compteur.ToString + ")" + " Version " + objVersionList(j).NumeroVersion.ToString + fileExt

                                    While File.Exists(pathFolder + newName)

                                        compteur += 1

                                        newName = fileName + "(" + compteur.ToString + ")" + " Version " + objVersionList(j).NumeroVersion.ToString + fileExt
                                    End While
                                    diskFileName = newName
                                End If

                                'Écrit le fichier E/F
                                WriteFileToDisk(fileStream, pathFolder + diskFileName)

                                fileStream.Close()
                                j += 1
                            Next

                        End If

                    Catch ex As Exception

                        m_logger.Error("Erreur lors de l'exportation du fichier ID: " + listIDFichier(index).ToString, ex)

                    End Try

                End If
            Next

        End If

        MessageBox.Show(My.Resources.frm_massiveExport_vb.mess_finish_files, "Succès", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ToolStripProgressBar1.Value = 0

    End Sub

    'Export les fichiers du treeview sélectionnés
    Private Sub ExportFilesSelection()

        'init
        Dim iDocument As IDocumentDAL = Nothing
        ' Same per-file steps as ExportFiles, but the ids come from the checked tree nodes instead
        ' of a convention-wide query.
        Dim iFolder As IDossierDAL = Nothing
        ' Ids are appended node by node in m_CheckedNodes order and never de-duplicated, so an id
        ' returned for two checked nodes is exported twice, and the second copy gets a "(1)" name.
        Dim listIDFichier As New List(Of Long)
        Dim filesStream As List(Of Stream)
        Dim filesName As List(Of String)
        Dim diskFileName As String = String.Empty
        Dim fileExt As String
        Dim fileName As String
        Dim objFichier As Fichier
        Dim objVersionList As VersionFichierList

        Dim pathFolder As String = String.Empty

        objVersionList = New VersionFichierList

        ' recuperer l'instance du DAL de la classe VersionFichier 
        iDocument = CType(GEDEntite.DALFactory.GetDAL(objSession, "document"), IDocumentDAL)
        iFolder = CType(GEDEntite.DALFactory.GetDAL(objSession, "dossier"), IDossierDAL)

        ' selection de dossier 
        For Each node As RadTreeNode In m_CheckedNodes

            'sélectionne les fichiers
            Dim objFichierList As SortableBindingList(Of Fichier) = Fichier.GetFilesListFromFolderExportMassif(CLng(cbxConvention.SelectedValue), CLng(node.Name), False, False, objSession, CLng(cbxUnitAdm.SelectedValue), cbxEtat.SelectedValue)

            ' Each node's files come from GetFilesListFromFolderExportMassif for that node's id,
            ' with the same unit and state filters as the full export.
            For Each fichier In objFichierList
                listIDFichier.Add(fichier.ID)
            Next

        Next

        ' The list is created empty above, so the test is on Count; with nothing collected only
        ' the completion message appears.
        If listIDFichier.Count > 0 Then

            ToolStripProgressBar1.Maximum = listIDFichier.Count
            ToolStripProgressBar1.Step = 1

            For index As Long = 0 To listIDFichier.Count - 1

                ToolStripProgressBar1.Value = index
                Application.DoEvents()

                'Array filesStream, fileName contenant les fichiers à extraire ou créer
                filesStream = New List(Of Stream)
                ' Fresh lists are created for each id before the Try, so a failure on one file
                ' leaves nothing behind for the next.
                filesName = New List(Of String)

                'Aller chercher l'objet fichier existant
                If listIDFichier(index) <> 0 Then

                    Try
                        Dim objFichierCourant As Fichier = Fichier.GetFichier(listIDFichier(index), objSession)

                        'Initialiser sur la base que c'est un fichier électronique, ensuite si c'est un courriel il va prendre la bonne extension dynamiquement.
                        fileExt = objFichierCourant.VersionCourrante.NomFichier.Substring(objFichierCourant.VersionCourrante.NomFichier.LastIndexOf("."), objFichierCourant.VersionCourrante.NomFichier.Length - objFichierCourant.VersionCourrante.NomFichier.LastIndexOf("."))

                        fileName = objFichierCourant.VersionCourrante.NomFichier.Substring(0, objFichierCourant.VersionCourrante.NomFichier.Length - fileExt.Length) + " - ID" + listIDFichier(index).ToString()

                        diskFileName = fileName + fileExt
                        removeInvalidChar(diskFileName)

                        'Récupère la liste des versions de fichier
                        If chkVersionFichier.Checked = True Then
                            objVersionList = iDocument.FetchListeVersionsFichier(listIDFichier(index), False)

                            'Ajouter les fichiers à extraire dans la liste filesStream
                            For Each verFichier As VersionFichier In objVersionList
                                If verFichier.IdRawData <> 0 Then

                                    Dim objDataFichier As New DataFichier
                                    objDataFichier = objDataFichier.Get(objSession, verFichier.IdRawData)

                                    filesStream.Add(New GALMEZA.ConversionWithAspose.ConversionWithAspose().InsertDocumentProperty(objDataFichier.Data, diskFileName, verFichier.IdFichier, String.Empty, System.IO.Path.GetTempFileName()))
                                    filesName.Add(verFichier.NomFichier)

                                Else
                                    'Fichier = sur disque
                                    filesStream.Add(AlroToUtils.ReadFileFromDisk(verFichier.NomFichierUnique))
                                    filesName.Add(verFichier.NomFichier)
                                End If

                            Next
                        Else
                            If objFichierCourant.VersionCourrante.IdRawData <> 0 Then

                                Dim objDataFichier As New DataFichier
                                objDataFichier = objDataFichier.Get(objSession, objFichierCourant.VersionCourrante.IdRawData)

                                filesStream.Add(New GALMEZA.ConversionWithAspose.ConversionWithAspose().InsertDocumentProperty(objDataFichier.Data, diskFileName, objFichierCourant.VersionCourrante.IdFichier, String.Empty, System.IO.Path.GetTempFileName()))
                                filesName.Add(objFichierCourant.VersionCourrante.NomFichier)

                            Else
                                'Fichier = sur disque
                                filesStream.Add(AlroToUtils.ReadFileFromDisk(objFichierCourant.VersionCourrante.NomFichierUnique))
                                filesName.Add(objFichierCourant.VersionCourrante.NomFichier)
                            End If
                        End If

                        'Écriture des fichiers sur disques si id objet racine n'est pas supprimé
                        Try
                            objFichier = Fichier.GetFichier(listIDFichier(index), objSession)
                        Catch ex As Exception
                            objFichier = Nothing
                        End Try

                        If objFichier IsNot Nothing AndAlso objFichier.Supprime <> "O" Then
                            'Controls pour travailler avec/sans codeclass

                            Dim idx As Long = 0
                            pathFolder = String.Empty

                            ' Same parent lookup as ExportFiles; files of the convention root node
                            ' and of folders that failed in the selection folder pass land in
                            ' pathDest.
                            For Each id In Me.idCodeClass
                                If id = objFichier.IDParent Then
                                    pathFolder = pathDest + Me.path(idx)
                                    Exit For
                                End If

                                idx += 1
                            Next

                            If String.IsNullOrEmpty(pathFolder) Then
                                pathFolder = pathDest
                            End If

                            If chkMeta.Checked Then
                                Dim XMLPath As String = pathFolder + diskFileName + ".xml"

                                If File.Exists(XMLPath) Then
                                    File.Delete(XMLPath)
                                End If

                                Dim fileXml As XmlDocument = WriteFileXML(objFichierCourant, objSession)
                                Dim xtWriter As New XmlTextWriter(XMLPath, System.Text.Encoding.UTF8)
                                xtWriter.Formatting = Formatting.Indented
                                xtWriter.Indentation = 2
                                fileXml.Save(xtWriter)
                                xtWriter.Close()
                            End If

                            Dim i As Integer = 0
                            For Each fileStream As Stream In filesStream

                                'Preparation des fichiers si version fichier 
                                fileExt = "." & AlroToUtils.GetExtension(filesName(i))

                                If Me.chkVersionFichier.Checked Then
                                    diskFileName = fileName + " Version " + objVersionList(i).NumeroVersion.ToString + fileExt
                                Else
                                    diskFileName = fileName + fileExt
                                End If


                                'Vérifie si le fichier physique existe déjà.
                                If (File.Exists(pathFolder + diskFileName) = True) Then

                                    'Boucle pour avoir un chemin de fichier non utilisé; max(x)
                                    Dim compteur As Integer = 1
                                    Dim newName As String = String.Empty

                                    If Me.chkVersionFichier.Checked Then
                                        newName = fileName + "(" + compteur.ToString + ")" + " Version " + objVersionList(i).NumeroVersion.ToString + fileExt

                                    Else
                                        newName = fileName + "(" + compteur.ToString + ")" + fileExt
                                    End If

                                    While File.Exists(pathFolder + newName)

                                        compteur += 1

                                        If Me.chkVersionFichier.Checked Then
                                            newName = fileName + "(" + compteur.ToString + ")" + " Version " + objVersionList(i).NumeroVersion.ToString + fileExt

                                        Else
                                            newName = fileName + "(" + compteur.ToString + ")" + fileExt
                                        End If

                                    End While
                                    diskFileName = newName
                                End If

                                'Écrit le fichier E/F
                                WriteFileToDisk(fileStream, pathFolder + diskFileName)

                                fileStream.Close()
                                i += 1
                            Next

                        End If

                    Catch ex As Exception

                        m_logger.Error("Erreur lors de l'exportation du fichier ID: " + listIDFichier(index).ToString, ex)

                    End Try
                End If
            Next

        End If

        MessageBox.Show(My.Resources.frm_massiveExport_vb.mess_finish_files, "Succès", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ToolStripProgressBar1.Value = 0
    End Sub


    ''' <summary>
    ''' Pre-order walk of the whole tree: a checked node is added before its children are visited,
    ''' and children of unchecked nodes are still visited, so a checked folder deep under an
    ''' unchecked one is found.
    ''' </summary>
    Private Sub GetCheckedNodes(levelNodes As RadTreeNodeCollection)
        For Each node As RadTreeNode In levelNodes
            If node.Checked Then
                m_CheckedNodes.Add(node)
            End If
            GetCheckedNodes(node.Nodes)
        Next
    End Sub

    'Exporter les courriels
    Private Sub ExportEmails()

        'init
        Dim pathFolder As String = String.Empty

        ' Full, folder-structured email export; the query passes "11" where the file exports pass
        ' "2". For each email it builds a disk name from the title, re-reads the email to skip
        ' deleted ones, finds its folder in idCodeClass and path, and makes the name unique with a
        ' "(n)" prefix. It then chooses the body text and decodes the HTML-encoded fields. Finally
        ' it either copies the stored .eml or .msg as it is or rebuilds an .eml through Aspose,
        ' and optionally writes the XML sidecar. Errors are logged per email and the loop
        ' continues.
        Dim listIDEmail As List(Of Long) = ObjetSysteme.FetchIndexableObjectsFromConventionExportMassif(CLng(cbxConvention.SelectedValue), objSession, "11", New DateTime(), New DateTime(), New DateTime(), New DateTime(), Nothing, Nothing, Nothing, Nothing, CLng(cbxUnitAdm.SelectedValue), cbxEtat.SelectedValue)

        If listIDEmail IsNot Nothing Then

            ToolStripProgressBar1.Maximum = listIDEmail.Count
            ToolStripProgressBar1.Step = 1

            'instanciation du convertisseur aspose pour les courriels.
            Dim cnvWithAspose As New GALMEZA.ConversionWithAspose.ConversionWithAspose

            For index As Long = 0 To listIDEmail.Count - 1

                ' sleep applicatif pour animation
                ToolStripProgressBar1.Value = index
                Application.DoEvents()

                If listIDEmail(index) <> 0 Then
                    Try
                        ' The extension of the stored Filename, taken after its last ".", decides
                        ' below whether the original is copied or rebuilt; a Filename without "."
                        ' throws, and the email is logged as failed.
                        Dim objetCourriel As Email = Email.GetEmail(listIDEmail(index), objSession)

                        'Récupéré le format du courriel avec le titre
                        Dim extensionName As String = objetCourriel.Filename.Substring(objetCourriel.Filename.LastIndexOf("."), objetCourriel.Filename.Length - objetCourriel.Filename.LastIndexOf("."))

                        'Création dynamique de l'extension .eml ou .msg
                        Dim diskFileName As String = objetCourriel.Titre + " - ID" + listIDEmail(index).ToString() + ".eml"
                        ' Decoding comes before removeInvalidChar so encoded reserved characters
                        ' are removed too: title "A &amp; B" with id 7 gives "A & B - ID7.eml".
                        diskFileName = HttpUtility.HtmlDecode(diskFileName)

                        ' Cleaning runs on the decoded name: "Q1: A/B - ID7.eml" becomes "Q1 AB -
                        ' ID7.eml". The name always starts with ".eml" and changes only when a
                        ' .msg original is copied.
                        removeInvalidChar(diskFileName)

                        Try
                            objetCourriel = Email.GetEmail(listIDEmail(index), objSession)
                        Catch ex As Exception
                            objetCourriel = Nothing
                        End Try

                        ' The second fetch replaces objetCourriel; a failure or a Supprime of "O"
                        ' skips this email without logging.
                        If objetCourriel IsNot Nothing AndAlso objetCourriel.Supprime <> "O" Then

                            Dim idx As Long = 0
                            pathFolder = String.Empty

                            For Each id In Me.idCodeClass
                                If id = objetCourriel.IDParent Then
                                    pathFolder = pathDest + Me.path(idx)
                                    Exit For
                                End If

                                idx += 1
                            Next

                            If String.IsNullOrEmpty(pathFolder) Then
                                pathFolder = pathDest
                            End If

                            'Vérifie si le fichier physique existe déjà.
                            If (File.Exists(pathFolder + diskFileName) = True) Then

                                'Boucle pour avoir un chemin de fichier non utilisé; max(x)
                                Dim compteur As Integer = 1
                                ' Emails put the counter in front of the name, while files insert
                                ' it before the extension: if "A - ID7.eml" and "(1)A - ID7.eml"
                                ' exist, the email is written as "(2)A - ID7.eml".
                                While File.Exists(pathFolder + "(" + compteur.ToString + ")" + diskFileName)
                                    compteur += 1
                                End While
                                diskFileName = "(" + compteur.ToString + ")" + diskFileName

                            End If

                            'Pour appliquer la bonne convertion en fonction du format de courriel.
                            Dim bodyRTF As String = String.Empty

                            Dim blnIsRTF As Boolean
                            Dim contentRTF As String

                            ' A stored RTF body, found by id in the database or by unique file
                            ' name on disk, goes through the body choice below; emails with
                            ' neither use Message as plain content.
                            If objetCourriel.IdBodyRTF > 0 OrElse objetCourriel.UniqueFileNameBodyRTF IsNot Nothing Then

                                Dim data As New DataFichier
                                ' The RadEditor from Telerik.Web.UI is only used in the non-RTF
                                ' branch below, where its Content is set and read back.
                                Dim objradEditor As New Telerik.Web.UI.RadEditor
                                Dim bytes As Byte() = Nothing
                                If objetCourriel.IdBodyRTF > 0 Then
                                    data = data.Get(objSession, objetCourriel.IdBodyRTF)
                                    bytes = data.DataToByte
                                    ' Encoding.Default decodes the bytes with the encoding the
                                    ' running system reports as default, so the text can differ
                                    ' between machines.
                                    bodyRTF = System.Text.Encoding.Default.GetString(bytes)
                                ElseIf objetCourriel.UniqueFileNameBodyRTF <> Nothing Then
                                    bytes = AlroToUtils.BuildByteArray(AlroToUtils.ReadFileFromDisk(objetCourriel.UniqueFileNameBodyRTF))
                                    bodyRTF = System.Text.Encoding.Default.GetString(bytes)
                                End If

                                'Si la chaine bodyRTF contient la balise rtf , on veut passer la chaine telle qu'elle dans la conversion de l'email
                                If bodyRTF.Contains("{\rtf") Then
                                    blnIsRTF = False
                                    contentRTF = objetCourriel.Message
                                Else
                                    blnIsRTF = True
                                    objradEditor.Content = bodyRTF
                                    contentRTF = objradEditor.Content
                                End If
                            Else
                                'Dans le cas de vieux fichier , on ignore le paramètre bodyRTF
                                blnIsRTF = False
                                contentRTF = objetCourriel.Message
                            End If

                            'decode all fields
                            Me.decodeHtml(objetCourriel, contentRTF)

                            ' Only stored .eml or .msg files, compared case-insensitively through
                            ' ToUpper, can be copied unchanged; any other extension is rebuilt as
                            ' an .eml by the converter under the name computed above.
                            If extensionName.ToUpper = ".EML" OrElse extensionName.ToUpper = ".MSG" Then

                                ' Titles containing "(Réponse)" or "(Response)" are rebuilt from
                                ' the email's fields, even when an original file exists.
                                If objetCourriel.Titre.Contains("(Réponse)") OrElse objetCourriel.Titre.Contains("(Response)") Then

                                    'Cas spécifique vient de clavarder on va recréer un .eml à partir des données du courriel
                                    cnvWithAspose.ConvertEmailtoEml(objSession, objetCourriel.DeliveredDate, contentRTF, objetCourriel.Subject, objetCourriel.From, objetCourriel.SentTo, objetCourriel.CopyTo, objetCourriel.AttachedFileLst, pathFolder + diskFileName, blnIsRTF)
                                Else
                                    'Récupération du data du document 
                                    Dim dataEmail As Stream
                                    ' Raw bytes come from the database when IdRawData is non-zero,
                                    ' otherwise from the disk file named by UniqueFileName.
                                    If objetCourriel.IdRawData <> 0 Then
                                        Dim dataFichier As New DataFichier
                                        dataEmail = dataFichier.Get(objSession, objetCourriel.IdRawData).Data
                                    Else
                                        dataEmail = AlroToUtils.ReadFileFromDisk(objetCourriel.UniqueFileName)
                                    End If
                                    ' When no stream is returned, no email file is written, though
                                    ' the XML sidecar below is still produced.
                                    If dataEmail IsNot Nothing Then

                                        If extensionName.ToUpper = ".MSG" Then
                                            ' A .msg original keeps its format: "A - ID7.eml"
                                            ' becomes "A - ID7" followed by the stored extension,
                                            ' with its case kept as stored.
                                            diskFileName = diskFileName.Replace(".eml", extensionName)
                                        End If

                                        WriteFileToDisk(dataEmail, pathFolder + diskFileName)

                                        ' The stream is closed here, once WriteFileToDisk has
                                        ' returned.
                                        dataEmail.Close()

                                    End If
                                End If

                            Else
                                cnvWithAspose.ConvertEmailtoEml(objSession, objetCourriel.DeliveredDate, contentRTF, objetCourriel.Subject, objetCourriel.From, objetCourriel.SentTo, objetCourriel.CopyTo, objetCourriel.AttachedFileLst, pathFolder + diskFileName, blnIsRTF)
                            End If

                            ' Export des meta donnée du document 
                            If chkMeta.Checked Then
                                ' The sidecar name follows the final disk name, prefix and .msg
                                ' change included, for example "(1)A - ID7.msg.xml"; a file's
                                ' sidecar, by contrast, is named before the collision step.
                                Dim XMLPath As String = pathFolder + diskFileName + ".xml"

                                If File.Exists(XMLPath) Then
                                    File.Delete(XMLPath)
                                End If

                                Dim fileXml As XmlDocument = WriteEmailXML(objetCourriel, objSession)
                                Dim xtWriter As New XmlTextWriter(XMLPath, System.Text.Encoding.UTF8)
                                xtWriter.Formatting = Formatting.Indented
                                xtWriter.Indentation = 2
                                fileXml.Save(xtWriter)
                                xtWriter.Close()
                            End If

                        End If

                    Catch ex As Exception

                        m_logger.Error("Erreur lors de l'exportation du courriel ID: " + listIDEmail(index).ToString, ex)

                    End Try

                End If
            Next

        End If

        ' Shown once per run, after the last email, however many emails failed.
        MessageBox.Show(My.Resources.frm_massiveExport_vb.mess_finish_emails, "Succès", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ToolStripProgressBar1.Value = 0

    End Sub

    'Exporter les courriels
    Private Sub ExportEmailsConstellio()

        'init
        Dim pathFolder As String = String.Empty

        ' Same body choice and copy-or-rebuild rules as ExportEmails, but every email goes flat
        ' into pathDest as "ID<id>.eml", or with the stored extension when a .msg original is
        ' copied, and no XML sidecar is written.
        Dim listIDEmail As List(Of Long) = ObjetSysteme.FetchIndexableObjectsFromConventionExportMassif(CLng(cbxConvention.SelectedValue), objSession, "11", New DateTime(), New DateTime(), New DateTime(), New DateTime(), Nothing, Nothing, Nothing, Nothing, CLng(cbxUnitAdm.SelectedValue), cbxEtat.SelectedValue)

        If listIDEmail IsNot Nothing Then

            ToolStripProgressBar1.Maximum = listIDEmail.Count
            ToolStripProgressBar1.Step = 1

            'instanciation du convertisseur aspose pour les courriels.
            Dim cnvWithAspose As New GALMEZA.ConversionWithAspose.ConversionWithAspose

            For index As Long = 0 To listIDEmail.Count - 1

                ' sleep applicatif pour animation
                ToolStripProgressBar1.Value = index
                Application.DoEvents()

                If listIDEmail(index) <> 0 Then
                    Try
                        Dim objetCourriel As Email = Email.GetEmail(listIDEmail(index), objSession)

                        'Récupéré le format du courriel avec le titre
                        Dim extensionName As String = objetCourriel.Filename.Substring(objetCourriel.Filename.LastIndexOf("."), objetCourriel.Filename.Length - objetCourriel.Filename.LastIndexOf("."))

                        'Création dynamique de l'extension .eml ou .msg
                        Dim diskFileName As String = "ID" + listIDEmail(index).ToString() + ".eml"
                        ' On a name made only of "ID", digits and ".eml", decoding and cleaning
                        ' leave it unchanged.
                        diskFileName = HttpUtility.HtmlDecode(diskFileName)

                        removeInvalidChar(diskFileName)

                        Try
                            objetCourriel = Email.GetEmail(listIDEmail(index), objSession)
                        Catch ex As Exception
                            objetCourriel = Nothing
                        End Try

                        If objetCourriel IsNot Nothing AndAlso objetCourriel.Supprime <> "O" Then

                            pathFolder = pathDest

                            'Vérifie si le fichier physique existe déjà.
                            If (File.Exists(pathFolder + diskFileName) = True) Then

                                'Boucle pour avoir un chemin de fichier non utilisé; max(x)
                                Dim compteur As Integer = 1
                                While File.Exists(pathFolder + "(" + compteur.ToString + ")" + diskFileName)
                                    compteur += 1
                                End While
                                ' Collision example: if "ID7.eml" already exists, the email
                                ' becomes "(1)ID7.eml".
                                diskFileName = "(" + compteur.ToString + ")" + diskFileName

                            End If

                            'Pour appliquer la bonne convertion en fonction du format de courriel.
                            Dim bodyRTF As String = String.Empty

                            Dim blnIsRTF As Boolean
                            Dim contentRTF As String

                            If objetCourriel.IdBodyRTF > 0 OrElse objetCourriel.UniqueFileNameBodyRTF IsNot Nothing Then

                                Dim data As New DataFichier
                                Dim objradEditor As New Telerik.Web.UI.RadEditor
                                Dim bytes As Byte() = Nothing
                                If objetCourriel.IdBodyRTF > 0 Then
                                    data = data.Get(objSession, objetCourriel.IdBodyRTF)
                                    bytes = data.DataToByte
                                    bodyRTF = System.Text.Encoding.Default.GetString(bytes)
                                ElseIf objetCourriel.UniqueFileNameBodyRTF <> Nothing Then
                                    bytes = AlroToUtils.BuildByteArray(AlroToUtils.ReadFileFromDisk(objetCourriel.UniqueFileNameBodyRTF))
                                    bodyRTF = System.Text.Encoding.Default.GetString(bytes)
                                End If

                                'Si la chaine bodyRTF contient la balise rtf , on veut passer la chaine telle qu'elle dans la conversion de l'email
                                If bodyRTF.Contains("{\rtf") Then
                                    blnIsRTF = False
                                    contentRTF = objetCourriel.Message
                                Else
                                    blnIsRTF = True
                                    objradEditor.Content = bodyRTF
                                    contentRTF = objradEditor.Content
                                End If
                            Else
                                'Dans le cas de vieux fichier , on ignore le paramètre bodyRTF
                                blnIsRTF = False
                                contentRTF = objetCourriel.Message
                            End If

                            'decode all fields
                            Me.decodeHtml(objetCourriel, contentRTF)

                            If extensionName.ToUpper = ".EML" OrElse extensionName.ToUpper = ".MSG" Then

                                If objetCourriel.Titre.Contains("(Réponse)") OrElse objetCourriel.Titre.Contains("(Response)") Then

                                    'Cas spécifique vient de clavarder on va recréer un .eml à partir des données du courriel
                                    cnvWithAspose.ConvertEmailtoEml(objSession, objetCourriel.DeliveredDate, contentRTF, objetCourriel.Subject, objetCourriel.From, objetCourriel.SentTo, objetCourriel.CopyTo, objetCourriel.AttachedFileLst, pathFolder + diskFileName, blnIsRTF)
                                Else
                                    'Récupération du data du document 
                                    Dim dataEmail As Stream
                                    If objetCourriel.IdRawData <> 0 Then
                                        Dim dataFichier As New DataFichier
                                        dataEmail = dataFichier.Get(objSession, objetCourriel.IdRawData).Data
                                    Else
                                        dataEmail = AlroToUtils.ReadFileFromDisk(objetCourriel.UniqueFileName)
                                    End If
                                    If dataEmail IsNot Nothing Then

                                        If extensionName.ToUpper = ".MSG" Then
                                            diskFileName = diskFileName.Replace(".eml", extensionName)
                                        End If

                                        WriteFileToDisk(dataEmail, pathFolder + diskFileName)

                                        dataEmail.Close()

                                    End If
                                End If

                            Else
                                ' Originals that are neither .eml nor .msg are rebuilt as
                                ' "ID<id>.eml" in pathDest.
                                cnvWithAspose.ConvertEmailtoEml(objSession, objetCourriel.DeliveredDate, contentRTF, objetCourriel.Subject, objetCourriel.From, objetCourriel.SentTo, objetCourriel.CopyTo, objetCourriel.AttachedFileLst, pathFolder + diskFileName, blnIsRTF)
                            End If
                        End If

                    Catch ex As Exception

                        m_logger.Error("Erreur lors de l'exportation du courriel ID: " + listIDEmail(index).ToString, ex)

                    End Try

                End If
            Next

        End If

        MessageBox.Show(My.Resources.frm_massiveExport_vb.mess_finish_emails, "Succès", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ToolStripProgressBar1.Value = 0

    End Sub

    'Exporter les courriels du treeview sélectionnés
    Private Sub ExportEmailsSelection()
        'init
        Dim listIDEmail As New List(Of Long)
        ' ExportEmails applied to the emails of the checked nodes. Ids are appended node by node
        ' without de-duplication, and the folder lookup, naming, body choice, copy-or-rebuild and
        ' XML steps are the same.
        Dim pathFolder As String = String.Empty


        ' selection de dossier 
        For Each node As RadTreeNode In m_CheckedNodes

            ' Emails of one node are fetched with the same unit and state filters as the full
            ' export.
            Dim objEmailList As SortableBindingList(Of Email) = Email.GetEMailsListFromFolderExportMassif(CLng(cbxConvention.SelectedValue), CLng(node.Name), False, objSession, CLng(cbxUnitAdm.SelectedValue), cbxEtat.SelectedValue)

            For Each email In objEmailList
                listIDEmail.Add(email.ID)
            Next

        Next

        ' listIDEmail is created above and only ever has items added, so this test always passes;
        ' with no ids the loop does not run and the message still appears.
        If listIDEmail IsNot Nothing Then

            ToolStripProgressBar1.Maximum = listIDEmail.Count
            ToolStripProgressBar1.Step = 1

            'instanciation du convertisseur aspose pour les courriels.
            Dim cnvWithAspose As New GALMEZA.ConversionWithAspose.ConversionWithAspose

            For index As Long = 0 To listIDEmail.Count - 1

                ' sleep applicatif pour animation
                ToolStripProgressBar1.Value = index
                Application.DoEvents()

                If listIDEmail(index) <> 0 Then
                    Try
                        Dim objetCourriel As Email = Email.GetEmail(listIDEmail(index), objSession)

                        'Récupéré le format du courriel avec le titre
                        Dim extensionName As String = objetCourriel.Filename.Substring(objetCourriel.Filename.LastIndexOf("."), objetCourriel.Filename.Length - objetCourriel.Filename.LastIndexOf("."))

                        'Création dynamique de l'extension .eml ou .msg
                        Dim diskFileName As String = objetCourriel.Titre + " - ID" + listIDEmail(index).ToString() + ".eml"
                        diskFileName = HttpUtility.HtmlDecode(diskFileName)

                        removeInvalidChar(diskFileName)

                        Try
                            objetCourriel = Email.GetEmail(listIDEmail(index), objSession)
                        Catch ex As Exception
                            objetCourriel = Nothing
                        End Try

                        If objetCourriel IsNot Nothing AndAlso objetCourriel.Supprime <> "O" Then

                            Dim idx As Long = 0
                            pathFolder = String.Empty

                            ' Emails of the root node, or of folders skipped by the selection
                            ' folder pass, fall back to pathDest.
                            For Each id In Me.idCodeClass
                                If id = objetCourriel.IDParent Then
                                    pathFolder = pathDest + Me.path(idx)
                                    Exit For
                                End If

                                idx += 1
                            Next

                            If String.IsNullOrEmpty(pathFolder) Then
                                pathFolder = pathDest
                            End If

                            'Vérifie si le fichier physique existe déjà.
                            If (File.Exists(pathFolder + diskFileName) = True) Then

                                'Boucle pour avoir un chemin de fichier non utilisé; max(x)
                                Dim compteur As Integer = 1
                                While File.Exists(pathFolder + "(" + compteur.ToString + ")" + diskFileName)
                                    compteur += 1
                                End While
                                diskFileName = "(" + compteur.ToString + ")" + diskFileName

                            End If

                            'Pour appliquer la bonne convertion en fonction du format de courriel.
                            Dim bodyRTF As String = String.Empty

                            Dim blnIsRTF As Boolean
                            Dim contentRTF As String

                            If objetCourriel.IdBodyRTF > 0 OrElse objetCourriel.UniqueFileNameBodyRTF IsNot Nothing Then

                                Dim data As New DataFichier
                                Dim objradEditor As New Telerik.Web.UI.RadEditor
                                Dim bytes As Byte() = Nothing
                                If objetCourriel.IdBodyRTF > 0 Then
                                    data = data.Get(objSession, objetCourriel.IdBodyRTF)
                                    bytes = data.DataToByte
                                    bodyRTF = System.Text.Encoding.Default.GetString(bytes)
                                ElseIf objetCourriel.UniqueFileNameBodyRTF <> Nothing Then
                                    bytes = AlroToUtils.BuildByteArray(AlroToUtils.ReadFileFromDisk(objetCourriel.UniqueFileNameBodyRTF))
                                    bodyRTF = System.Text.Encoding.Default.GetString(bytes)
                                End If

                                'Si la chaine bodyRTF contient la balise rtf , on veut passer la chaine telle qu'elle dans la conversion de l'email
                                If bodyRTF.Contains("{\rtf") Then
                                    blnIsRTF = False
                                    contentRTF = objetCourriel.Message
                                Else
                                    blnIsRTF = True
                                    objradEditor.Content = bodyRTF
                                    contentRTF = objradEditor.Content
                                End If
                            Else
                                'Dans le cas de vieux fichier , on ignore le paramètre bodyRTF
                                blnIsRTF = False
                                contentRTF = objetCourriel.Message
                            End If

                            'decode all fields
                            Me.decodeHtml(objetCourriel, contentRTF)

                            If extensionName.ToUpper = ".EML" OrElse extensionName.ToUpper = ".MSG" Then

                                If objetCourriel.Titre.Contains("(Réponse)") OrElse objetCourriel.Titre.Contains("(Response)") Then

                                    'Cas spécifique vient de clavarder on va recréer un .eml à partir des données du courriel
                                    cnvWithAspose.ConvertEmailtoEml(objSession, objetCourriel.DeliveredDate, contentRTF, objetCourriel.Subject, objetCourriel.From, objetCourriel.SentTo, objetCourriel.CopyTo, objetCourriel.AttachedFileLst, pathFolder + diskFileName, blnIsRTF)
                                Else
                                    'Récupération du data du document 
                                    Dim dataEmail As Stream
                                    If objetCourriel.IdRawData <> 0 Then
                                        Dim dataFichier As New DataFichier
                                        dataEmail = dataFichier.Get(objSession, objetCourriel.IdRawData).Data
                                    Else
                                        dataEmail = AlroToUtils.ReadFileFromDisk(objetCourriel.UniqueFileName)
                                    End If
                                    If dataEmail IsNot Nothing Then

                                        If extensionName.ToUpper = ".MSG" Then
                                            diskFileName = diskFileName.Replace(".eml", extensionName)
                                        End If

                                        WriteFileToDisk(dataEmail, pathFolder + diskFileName)

                                        dataEmail.Close()

                                    End If
                                End If

                            Else
                                cnvWithAspose.ConvertEmailtoEml(objSession, objetCourriel.DeliveredDate, contentRTF, objetCourriel.Subject, objetCourriel.From, objetCourriel.SentTo, objetCourriel.CopyTo, objetCourriel.AttachedFileLst, pathFolder + diskFileName, blnIsRTF)
                            End If

                            ' Export des meta donnée du document 
                            If chkMeta.Checked Then
                                Dim XMLPath As String = pathFolder + diskFileName + ".xml"

                                If File.Exists(XMLPath) Then
                                    File.Delete(XMLPath)
                                End If

                                Dim fileXml As XmlDocument = WriteEmailXML(objetCourriel, objSession)
                                Dim xtWriter As New XmlTextWriter(XMLPath, System.Text.Encoding.UTF8)
                                xtWriter.Formatting = Formatting.Indented
                                xtWriter.Indentation = 2
                                fileXml.Save(xtWriter)
                                xtWriter.Close()
                            End If

                        End If

                    Catch ex As Exception

                        m_logger.Error("Erreur lors de l'exportation du courriel ID: " + listIDEmail(index).ToString, ex)

                    End Try

                End If
            Next

        End If

        MessageBox.Show(My.Resources.frm_massiveExport_vb.mess_finish_emails, "Succès", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ToolStripProgressBar1.Value = 0

    End Sub

    'Décoder les informations du fichier (ne pas effacer la méthode en cours d'utilisation)
    Private Sub decodeHtml(ByRef objetCourriel As Email, ByRef mailform As String)

        ' HTML-decodes the body text and the Subject, From, SentTo and CopyTo fields in place;
        ' mailform is ByRef, so the caller's contentRTF receives the decoded text. Empty or
        ' Nothing values are left as they are. For example, "R&eacute;union &amp; suivi" becomes
        ' "Réunion & suivi".
        If Not String.IsNullOrEmpty(mailform) Then
            mailform = HttpUtility.HtmlDecode(mailform)
        End If

        If Not String.IsNullOrEmpty(objetCourriel.Subject) Then
            objetCourriel.Subject = HttpUtility.HtmlDecode(objetCourriel.Subject)
        End If

        If Not String.IsNullOrEmpty(objetCourriel.From) Then
            objetCourriel.From = HttpUtility.HtmlDecode(objetCourriel.From)
        End If

        If Not String.IsNullOrEmpty(objetCourriel.SentTo) Then
            objetCourriel.SentTo = HttpUtility.HtmlDecode(objetCourriel.SentTo)
        End If

        If Not String.IsNullOrEmpty(objetCourriel.CopyTo) Then
            objetCourriel.CopyTo = HttpUtility.HtmlDecode(objetCourriel.CopyTo)
        End If
    End Sub

    Private Sub removeInvalidChar(ByRef [field] As String)

        ' Colons, slashes, "*", "?", double quotes, "<", ">" and "|" are removed, while
        ' backslashes become spaces. For example, "Q1: a/b\c?" becomes "Q1 ab c". The result is
        ' written back through ByRef, and Nothing or empty strings are returned untouched.
        If Not String.IsNullOrEmpty([field]) Then
            [field] = [field].Replace(":", String.Empty)
            [field] = [field].Replace(":\", " ")
            [field] = [field].Replace("\", " ")
            [field] = [field].Replace("/", String.Empty)
            [field] = [field].Replace(":", String.Empty)
            [field] = [field].Replace("*", String.Empty)
            [field] = [field].Replace("?", String.Empty)
            [field] = [field].Replace("""", String.Empty)
            [field] = [field].Replace("<", String.Empty)
            [field] = [field].Replace(">", String.Empty)
            [field] = [field].Replace("|", String.Empty)
        End If

    End Sub

#End Region

    Private Sub LoadUnitesAdministratives()

        ' Fills cbxUnitAdm with the selected convention's units, sorted ascending by CodeFormat. A
        ' "Toutes les unités" entry with Id 0 is inserted at index 0 after sorting, so it stays
        ' first. The export queries receive CLng(cbxUnitAdm.SelectedValue).
        Dim unitesAdministratives As SortableBindingList(Of UniteAdministrative) = UniteAdministrative.GetUnitesAdminByConvention(objSession, CLng(cbxConvention.SelectedValue))

        'Trier par nom de code
        unitesAdministratives.SortList("CodeFormat", ComponentModel.ListSortDirection.Ascending)

        'Ajouter tous
        Dim uniteAllOption As New UniteAdministrative
        uniteAllOption.Code = "Toutes les unités"
        uniteAllOption.Id = 0

        unitesAdministratives.Insert(0, uniteAllOption)

        cbxUnitAdm.DataSource = unitesAdministratives

    End Sub

    ''' <summary>
    ''' Reload button: resets the progress bar, rebuilds the tree for the selected convention under
    ''' the wait cursor, reloads the unit list for that convention, and then restores the default
    ''' cursor that PopulateTreeView replaced.
    ''' </summary>
    Private Sub bntLoadTreeview_Click(sender As System.Object, e As System.EventArgs) Handles bntLoadTreeview.Click

        'reset progress bar
        ToolStripProgressBar1.Maximum = 0
        ToolStripProgressBar1.Value = 0

        'reload convention
        Me.PopulateTreeView(CLng(cbxConvention.SelectedValue), "user")
        ' Refreshing the units here keeps the unit filter in step with the convention after a
        ' convention change, which cbxConvention_SelectedIndexChanged does not do.
        Me.LoadUnitesAdministratives()
        Me.Cursor = Cursors.Default
    End Sub


End Class
