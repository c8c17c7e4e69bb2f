<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SetIDForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SetIDForm))
        Me.LayerList = New System.Windows.Forms.ListView()
        Me.Andmekiht = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ObjekteKokku = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ETAKIDmaaramata = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.AssignButton = New System.Windows.Forms.Button()
        Me.CancelB = New System.Windows.Forms.Button()
        Me.EditSession = New System.Windows.Forms.CheckBox()
        Me.StatusStrip = New System.Windows.Forms.StatusStrip()
        Me.SBar = New System.Windows.Forms.ToolStripStatusLabel()
        Me.LayerPanel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.FeaturePanel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.StatusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'LayerList
        '
        Me.LayerList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.LayerList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Andmekiht, Me.ObjekteKokku, Me.ETAKIDmaaramata})
        Me.LayerList.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(186, Byte))
        Me.LayerList.FullRowSelect = True
        Me.LayerList.HideSelection = False
        Me.LayerList.Location = New System.Drawing.Point(12, 40)
        Me.LayerList.Name = "LayerList"
        Me.LayerList.Size = New System.Drawing.Size(492, 188)
        Me.LayerList.TabIndex = 0
        Me.LayerList.UseCompatibleStateImageBehavior = False
        Me.LayerList.View = System.Windows.Forms.View.Details
        '
        'Andmekiht
        '
        Me.Andmekiht.Text = "Andmekiht  ▲"
        Me.Andmekiht.Width = 195
        '
        'ObjekteKokku
        '
        Me.ObjekteKokku.Text = "Objekte kokku"
        Me.ObjekteKokku.Width = 133
        '
        'ETAKIDmaaramata
        '
        Me.ETAKIDmaaramata.Text = "ETAK ID määramata"
        Me.ETAKIDmaaramata.Width = 160
        '
        'AssignButton
        '
        Me.AssignButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.AssignButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.AssignButton.Location = New System.Drawing.Point(105, 256)
        Me.AssignButton.Name = "AssignButton"
        Me.AssignButton.Size = New System.Drawing.Size(80, 34)
        Me.AssignButton.TabIndex = 1
        Me.AssignButton.Text = "Omista"
        Me.AssignButton.UseVisualStyleBackColor = True
        '
        'CancelB
        '
        Me.CancelB.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.CancelB.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelB.Location = New System.Drawing.Point(310, 256)
        Me.CancelB.Name = "CancelB"
        Me.CancelB.Size = New System.Drawing.Size(94, 34)
        Me.CancelB.TabIndex = 2
        Me.CancelB.Text = "Loobu"
        Me.CancelB.UseVisualStyleBackColor = True
        '
        'EditSession
        '
        Me.EditSession.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.EditSession.AutoSize = True
        Me.EditSession.Checked = True
        Me.EditSession.CheckState = System.Windows.Forms.CheckState.Checked
        Me.EditSession.Location = New System.Drawing.Point(12, 238)
        Me.EditSession.Name = "EditSession"
        Me.EditSession.Size = New System.Drawing.Size(127, 17)
        Me.EditSession.TabIndex = 3
        Me.EditSession.Text = "Redigeerimissessioon"
        Me.EditSession.UseVisualStyleBackColor = True
        '
        'StatusStrip
        '
        Me.StatusStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SBar, Me.LayerPanel, Me.ProgressBar, Me.FeaturePanel})
        Me.StatusStrip.Location = New System.Drawing.Point(0, 330)
        Me.StatusStrip.Name = "StatusStrip"
        Me.StatusStrip.Size = New System.Drawing.Size(516, 22)
        Me.StatusStrip.TabIndex = 4
        Me.StatusStrip.Text = "StatusStrip1"
        '
        'SBar
        '
        Me.SBar.Name = "SBar"
        Me.SBar.Size = New System.Drawing.Size(0, 17)
        '
        'LayerPanel
        '
        Me.LayerPanel.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.LayerPanel.Name = "LayerPanel"
        Me.LayerPanel.Size = New System.Drawing.Size(8, 17)
        Me.LayerPanel.Text = " "
        '
        'ProgressBar
        '
        Me.ProgressBar.Maximum = 1
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(200, 16)
        Me.ProgressBar.Visible = False
        '
        'FeaturePanel
        '
        Me.FeaturePanel.Name = "FeaturePanel"
        Me.FeaturePanel.Size = New System.Drawing.Size(8, 17)
        Me.FeaturePanel.Text = " "
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(186, Byte))
        Me.Label1.Location = New System.Drawing.Point(184, 307)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(148, 18)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Geodata Office 2007-2013"
        '
        'SetIDForm
        '
        Me.AcceptButton = Me.AssignButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CancelB
        Me.ClientSize = New System.Drawing.Size(516, 352)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.StatusStrip)
        Me.Controls.Add(Me.EditSession)
        Me.Controls.Add(Me.CancelB)
        Me.Controls.Add(Me.AssignButton)
        Me.Controls.Add(Me.LayerList)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(400, 300)
        Me.Name = "SetIDForm"
        Me.Text = "Set ETAK_ID"
        Me.StatusStrip.ResumeLayout(False)
        Me.StatusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LayerList As System.Windows.Forms.ListView
    Friend WithEvents Andmekiht As System.Windows.Forms.ColumnHeader
    Friend WithEvents ObjekteKokku As System.Windows.Forms.ColumnHeader
    Friend WithEvents ETAKIDmaaramata As System.Windows.Forms.ColumnHeader
    Friend WithEvents AssignButton As System.Windows.Forms.Button
    Friend WithEvents CancelB As System.Windows.Forms.Button
    Friend WithEvents EditSession As System.Windows.Forms.CheckBox
    Friend WithEvents StatusStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents SBar As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents LayerPanel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents FeaturePanel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ProgressBar As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
