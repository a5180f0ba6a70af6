<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MergeUtilityView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblFromFamily = New System.Windows.Forms.Label()
        Me.txtFromFamily = New System.Windows.Forms.TextBox()
        Me.lblToFamily = New System.Windows.Forms.Label()
        Me.txtToFamily = New System.Windows.Forms.TextBox()
        Me.btnRetrieve = New System.Windows.Forms.Button()
        Me.splitTrees = New System.Windows.Forms.SplitContainer()
        Me.tvFrom = New System.Windows.Forms.TreeView()
        Me.tvTo = New System.Windows.Forms.TreeView()
        Me.pnlTop.SuspendLayout()
        Me.splitTrees.Panel1.SuspendLayout()
        Me.splitTrees.Panel2.SuspendLayout()
        Me.splitTrees.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.lblFromFamily)
        Me.pnlTop.Controls.Add(Me.txtFromFamily)
        Me.pnlTop.Controls.Add(Me.lblToFamily)
        Me.pnlTop.Controls.Add(Me.txtToFamily)
        Me.pnlTop.Controls.Add(Me.btnRetrieve)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(760, 36)
        '
        'lblFromFamily
        '
        Me.lblFromFamily.Location = New System.Drawing.Point(8, 10)
        Me.lblFromFamily.Name = "lblFromFamily"
        Me.lblFromFamily.Size = New System.Drawing.Size(80, 20)
        Me.lblFromFamily.Text = "From Family"
        '
        'txtFromFamily
        '
        Me.txtFromFamily.Location = New System.Drawing.Point(90, 7)
        Me.txtFromFamily.Name = "txtFromFamily"
        Me.txtFromFamily.Size = New System.Drawing.Size(100, 20)
        '
        'lblToFamily
        '
        Me.lblToFamily.Location = New System.Drawing.Point(210, 10)
        Me.lblToFamily.Name = "lblToFamily"
        Me.lblToFamily.Size = New System.Drawing.Size(70, 20)
        Me.lblToFamily.Text = "To Family"
        '
        'txtToFamily
        '
        Me.txtToFamily.Location = New System.Drawing.Point(282, 7)
        Me.txtToFamily.Name = "txtToFamily"
        Me.txtToFamily.Size = New System.Drawing.Size(100, 20)
        '
        'btnRetrieve
        '
        Me.btnRetrieve.Location = New System.Drawing.Point(400, 5)
        Me.btnRetrieve.Name = "btnRetrieve"
        Me.btnRetrieve.Size = New System.Drawing.Size(80, 24)
        Me.btnRetrieve.Text = "&Retrieve"
        '
        'splitTrees
        '
        Me.splitTrees.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitTrees.Name = "splitTrees"
        Me.splitTrees.Panel1.Controls.Add(Me.tvFrom)
        Me.splitTrees.Panel2.Controls.Add(Me.tvTo)
        Me.splitTrees.Size = New System.Drawing.Size(760, 464)
        Me.splitTrees.SplitterDistance = 378
        '
        'tvFrom
        '
        Me.tvFrom.CheckBoxes = True
        Me.tvFrom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvFrom.HideSelection = False
        Me.tvFrom.Name = "tvFrom"
        '
        'tvTo
        '
        Me.tvTo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvTo.HideSelection = False
        Me.tvTo.Name = "tvTo"
        '
        'MergeUtilityView
        '
        Me.Controls.Add(Me.splitTrees)
        Me.Controls.Add(Me.pnlTop)
        Me.Name = "MergeUtilityView"
        Me.Size = New System.Drawing.Size(760, 500)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.splitTrees.Panel1.ResumeLayout(False)
        Me.splitTrees.Panel2.ResumeLayout(False)
        Me.splitTrees.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblFromFamily As System.Windows.Forms.Label
    Friend WithEvents txtFromFamily As System.Windows.Forms.TextBox
    Friend WithEvents lblToFamily As System.Windows.Forms.Label
    Friend WithEvents txtToFamily As System.Windows.Forms.TextBox
    Friend WithEvents btnRetrieve As System.Windows.Forms.Button
    Friend WithEvents splitTrees As System.Windows.Forms.SplitContainer
    Friend WithEvents tvFrom As System.Windows.Forms.TreeView
    Friend WithEvents tvTo As System.Windows.Forms.TreeView
End Class
