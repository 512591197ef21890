<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_massiveExport
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_massiveExport))
        Me.lblConvention = New System.Windows.Forms.Label()
        Me.cbxConvention = New System.Windows.Forms.ComboBox()
        Me.lblDest = New System.Windows.Forms.Label()
        Me.DestPath = New System.Windows.Forms.MaskedTextBox()
        Me.btnDest = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.lbl_mess_path_dest = New System.Windows.Forms.Label()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.chkExportFichier = New System.Windows.Forms.CheckBox()
        Me.chkExportCourriel = New System.Windows.Forms.CheckBox()
        Me.trvFolders = New Telerik.WinControls.UI.RadTreeView()
        Me.btnStartSelection = New System.Windows.Forms.Button()
        Me.lblEtat = New System.Windows.Forms.Label()
        Me.lblUnitAdm = New System.Windows.Forms.Label()
        Me.cbxUnitAdm = New System.Windows.Forms.ComboBox()
        Me.cbxEtat = New System.Windows.Forms.ComboBox()
        Me.chkDeleteEmptyFolders = New System.Windows.Forms.CheckBox()
        Me.chkMeta = New System.Windows.Forms.CheckBox()
        Me.bntLoadTreeview = New System.Windows.Forms.Button()
        Me.chkCodeClassExport = New System.Windows.Forms.CheckBox()
        Me.chkVersionFichier = New System.Windows.Forms.CheckBox()
        Me.ToolStrip1.SuspendLayout()
        CType(Me.trvFolders, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblConvention
        '
        Me.lblConvention.AutoSize = True
        Me.lblConvention.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConvention.Location = New System.Drawing.Point(12, 13)
        Me.lblConvention.Name = "lblConvention"
        Me.lblConvention.Size = New System.Drawing.Size(0, 13)
        Me.lblConvention.TabIndex = 0
        '
        'cbxConvention
        '
        Me.cbxConvention.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.cbxConvention.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cbxConvention.DisplayMember = "CODE"
        Me.cbxConvention.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbxConvention.FormattingEnabled = True
        Me.cbxConvention.Location = New System.Drawing.Point(79, 13)
        Me.cbxConvention.Name = "cbxConvention"
        Me.cbxConvention.Size = New System.Drawing.Size(371, 21)
        Me.cbxConvention.TabIndex = 1
        Me.cbxConvention.ValueMember = "ID"
        '
        'lblDest
        '
        Me.lblDest.AutoSize = True
        Me.lblDest.Location = New System.Drawing.Point(12, 430)
        Me.lblDest.Name = "lblDest"
        Me.lblDest.Size = New System.Drawing.Size(0, 13)
        Me.lblDest.TabIndex = 2
        '
        'DestPath
        '
        Me.DestPath.Location = New System.Drawing.Point(79, 423)
        Me.DestPath.Name = "DestPath"
        Me.DestPath.Size = New System.Drawing.Size(659, 20)
        Me.DestPath.TabIndex = 3
        '
        'btnDest
        '
        Me.btnDest.Location = New System.Drawing.Point(744, 420)
        Me.btnDest.Name = "btnDest"
        Me.btnDest.Size = New System.Drawing.Size(27, 23)
        Me.btnDest.TabIndex = 4
        Me.btnDest.Text = "..."
        Me.btnDest.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(454, 694)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(118, 23)
        Me.btnStart.TabIndex = 5
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(702, 694)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(75, 23)
        Me.btnExit.TabIndex = 6
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'lbl_mess_path_dest
        '
        Me.lbl_mess_path_dest.AutoSize = True
        Me.lbl_mess_path_dest.ForeColor = System.Drawing.Color.Red
        Me.lbl_mess_path_dest.Location = New System.Drawing.Point(6, 455)
        Me.lbl_mess_path_dest.Name = "lbl_mess_path_dest"
        Me.lbl_mess_path_dest.Size = New System.Drawing.Size(0, 13)
        Me.lbl_mess_path_dest.TabIndex = 7
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripProgressBar1})
        Me.ToolStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Table
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 729)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.ToolStrip1.ShowItemToolTips = False
        Me.ToolStrip1.Size = New System.Drawing.Size(795, 22)
        Me.ToolStrip1.TabIndex = 8
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripProgressBar1
        '
        Me.ToolStripProgressBar1.Margin = New System.Windows.Forms.Padding(1, 3, 1, 3)
        Me.ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        Me.ToolStripProgressBar1.Size = New System.Drawing.Size(780, 16)
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(715, 18)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(10, 8)
        Me.ProgressBar1.TabIndex = 9
        Me.ProgressBar1.Visible = False
        '
        'chkExportFichier
        '
        Me.chkExportFichier.AutoSize = True
        Me.chkExportFichier.Checked = True
        Me.chkExportFichier.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkExportFichier.Location = New System.Drawing.Point(79, 564)
        Me.chkExportFichier.Name = "chkExportFichier"
        Me.chkExportFichier.Size = New System.Drawing.Size(15, 14)
        Me.chkExportFichier.TabIndex = 10
        Me.chkExportFichier.UseVisualStyleBackColor = True
        '
        'chkExportCourriel
        '
        Me.chkExportCourriel.AutoSize = True
        Me.chkExportCourriel.Checked = True
        Me.chkExportCourriel.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkExportCourriel.Location = New System.Drawing.Point(79, 588)
        Me.chkExportCourriel.Name = "chkExportCourriel"
        Me.chkExportCourriel.Size = New System.Drawing.Size(15, 14)
        Me.chkExportCourriel.TabIndex = 11
        Me.chkExportCourriel.UseVisualStyleBackColor = True
        '
        'trvFolders
        '
        Me.trvFolders.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.trvFolders.CheckBoxes = True
        Me.trvFolders.Location = New System.Drawing.Point(79, 41)
        Me.trvFolders.MultiSelect = True
        Me.trvFolders.Name = "trvFolders"
        '
        '
        '
        Me.trvFolders.RootElement.ControlBounds = New System.Drawing.Rectangle(79, 41, 150, 250)
        Me.trvFolders.Size = New System.Drawing.Size(692, 365)
        Me.trvFolders.SpacingBetweenNodes = -1
        Me.trvFolders.TabIndex = 12
        Me.trvFolders.ThemeName = "ControlDefault"
        '
        'btnStartSelection
        '
        Me.btnStartSelection.Location = New System.Drawing.Point(578, 694)
        Me.btnStartSelection.Name = "btnStartSelection"
        Me.btnStartSelection.Size = New System.Drawing.Size(118, 23)
        Me.btnStartSelection.TabIndex = 13
        Me.btnStartSelection.UseVisualStyleBackColor = True
        '
        'lblEtat
        '
        Me.lblEtat.AutoSize = True
        Me.lblEtat.Location = New System.Drawing.Point(76, 467)
        Me.lblEtat.Name = "lblEtat"
        Me.lblEtat.Size = New System.Drawing.Size(26, 13)
        Me.lblEtat.TabIndex = 14
        Me.lblEtat.Text = "État"
        '
        'lblUnitAdm
        '
        Me.lblUnitAdm.AutoSize = True
        Me.lblUnitAdm.Location = New System.Drawing.Point(76, 517)
        Me.lblUnitAdm.Name = "lblUnitAdm"
        Me.lblUnitAdm.Size = New System.Drawing.Size(109, 13)
        Me.lblUnitAdm.TabIndex = 16
        Me.lblUnitAdm.Text = "Unités administratives"
        '
        'cbxUnitAdm
        '
        Me.cbxUnitAdm.DisplayMember = "CodeFormat"
        Me.cbxUnitAdm.FormattingEnabled = True
        Me.cbxUnitAdm.Location = New System.Drawing.Point(79, 533)
        Me.cbxUnitAdm.Name = "cbxUnitAdm"
        Me.cbxUnitAdm.Size = New System.Drawing.Size(426, 21)
        Me.cbxUnitAdm.TabIndex = 17
        Me.cbxUnitAdm.ValueMember = "ID"
        '
        'cbxEtat
        '
        Me.cbxEtat.DisplayMember = "TEXT"
        Me.cbxEtat.FormattingEnabled = True
        Me.cbxEtat.Location = New System.Drawing.Point(79, 484)
        Me.cbxEtat.Name = "cbxEtat"
        Me.cbxEtat.Size = New System.Drawing.Size(121, 21)
        Me.cbxEtat.TabIndex = 18
        Me.cbxEtat.ValueMember = "VALUE"
        '
        'chkDeleteEmptyFolders
        '
        Me.chkDeleteEmptyFolders.AutoSize = True
        Me.chkDeleteEmptyFolders.Location = New System.Drawing.Point(79, 609)
        Me.chkDeleteEmptyFolders.Name = "chkDeleteEmptyFolders"
        Me.chkDeleteEmptyFolders.Size = New System.Drawing.Size(304, 17)
        Me.chkDeleteEmptyFolders.TabIndex = 19
        Me.chkDeleteEmptyFolders.Text = "Supprimer les dossiers vides après l'extraction des données"
        Me.chkDeleteEmptyFolders.UseVisualStyleBackColor = True
        '
        'chkMeta
        '
        Me.chkMeta.AutoSize = True
        Me.chkMeta.Location = New System.Drawing.Point(79, 632)
        Me.chkMeta.Name = "chkMeta"
        Me.chkMeta.Size = New System.Drawing.Size(339, 17)
        Me.chkMeta.TabIndex = 20
        Me.chkMeta.Text = "Créer un fichier XML pour les métadonnées des fichiers et courriels"
        Me.chkMeta.UseVisualStyleBackColor = True
        '
        'bntLoadTreeview
        '
        Me.bntLoadTreeview.Location = New System.Drawing.Point(467, 13)
        Me.bntLoadTreeview.Name = "bntLoadTreeview"
        Me.bntLoadTreeview.Size = New System.Drawing.Size(130, 23)
        Me.bntLoadTreeview.TabIndex = 21
        Me.bntLoadTreeview.Text = "Charger la convention"
        Me.bntLoadTreeview.UseVisualStyleBackColor = True
        '
        'chkCodeClassExport
        '
        Me.chkCodeClassExport.AutoSize = True
        Me.chkCodeClassExport.Location = New System.Drawing.Point(79, 655)
        Me.chkCodeClassExport.Name = "chkCodeClassExport"
        Me.chkCodeClassExport.Size = New System.Drawing.Size(327, 17)
        Me.chkCodeClassExport.TabIndex = 22
        Me.chkCodeClassExport.Text = "Créer l'arborescence avec uniquement les codes de classement"
        Me.chkCodeClassExport.UseVisualStyleBackColor = True
        '
        'chkVersionFichier
        '
        Me.chkVersionFichier.AutoSize = True
        Me.chkVersionFichier.Location = New System.Drawing.Point(79, 678)
        Me.chkVersionFichier.Name = "chkVersionFichier"
        Me.chkVersionFichier.Size = New System.Drawing.Size(241, 17)
        Me.chkVersionFichier.TabIndex = 23
        Me.chkVersionFichier.Text = "Extraire toutes les versions de chaque fichiers"
        Me.chkVersionFichier.UseVisualStyleBackColor = True
        '
        'frm_massiveExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(795, 751)
        Me.Controls.Add(Me.chkVersionFichier)
        Me.Controls.Add(Me.chkCodeClassExport)
        Me.Controls.Add(Me.bntLoadTreeview)
        Me.Controls.Add(Me.chkMeta)
        Me.Controls.Add(Me.chkDeleteEmptyFolders)
        Me.Controls.Add(Me.cbxEtat)
        Me.Controls.Add(Me.cbxUnitAdm)
        Me.Controls.Add(Me.lblUnitAdm)
        Me.Controls.Add(Me.lblEtat)
        Me.Controls.Add(Me.btnStartSelection)
        Me.Controls.Add(Me.trvFolders)
        Me.Controls.Add(Me.chkExportCourriel)
        Me.Controls.Add(Me.chkExportFichier)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.lbl_mess_path_dest)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.btnDest)
        Me.Controls.Add(Me.DestPath)
        Me.Controls.Add(Me.lblDest)
        Me.Controls.Add(Me.cbxConvention)
        Me.Controls.Add(Me.lblConvention)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frm_massiveExport"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frm_massiveExport"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        CType(Me.trvFolders, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblConvention As System.Windows.Forms.Label
    Friend WithEvents cbxConvention As System.Windows.Forms.ComboBox
    Friend WithEvents lblDest As System.Windows.Forms.Label
    Friend WithEvents DestPath As System.Windows.Forms.MaskedTextBox
    Friend WithEvents btnDest As System.Windows.Forms.Button
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents lbl_mess_path_dest As System.Windows.Forms.Label
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents chkExportFichier As System.Windows.Forms.CheckBox
    Friend WithEvents chkExportCourriel As System.Windows.Forms.CheckBox
    Friend WithEvents btnStartSelection As System.Windows.Forms.Button
    Private WithEvents trvFolders As Telerik.WinControls.UI.RadTreeView
    Friend WithEvents lblEtat As System.Windows.Forms.Label
    Friend WithEvents lblUnitAdm As System.Windows.Forms.Label
    Friend WithEvents cbxUnitAdm As System.Windows.Forms.ComboBox
    Friend WithEvents cbxEtat As System.Windows.Forms.ComboBox
    Friend WithEvents chkDeleteEmptyFolders As System.Windows.Forms.CheckBox
    Friend WithEvents chkMeta As System.Windows.Forms.CheckBox
    Friend WithEvents bntLoadTreeview As System.Windows.Forms.Button
    Friend WithEvents chkCodeClassExport As System.Windows.Forms.CheckBox
    Friend WithEvents chkVersionFichier As System.Windows.Forms.CheckBox

End Class
