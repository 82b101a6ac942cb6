Namespace Forms
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class frmMain
        Inherits System.Windows.Forms.Form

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

        Private components As System.ComponentModel.IContainer

        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container()
            Me.graHeader = New QC.Forms.Controls.GradientPanel()
            Me.txtFile = New System.Windows.Forms.TextBox()
            Me.cmdFile = New System.Windows.Forms.Button()
            Me.lvwList = New QC.Forms.Controls.ListView()
            Me.colFile = New System.Windows.Forms.ColumnHeader()
            Me.colStatus = New System.Windows.Forms.ColumnHeader()
            Me.imlStatus = New System.Windows.Forms.ImageList(Me.components)
            Me.graFooter = New QC.Forms.Controls.GradientPanel()
            Me.tmrClose = New System.Windows.Forms.Timer(Me.components)
            Me.SuspendLayout()
            '
            'graHeader
            '
            Me.graHeader.Body = "Choose an SFV or MD5 checksum list, then press Check."
            Me.graHeader.Dock = System.Windows.Forms.DockStyle.Top
            Me.graHeader.Location = New System.Drawing.Point(0, 0)
            Me.graHeader.Name = "graHeader"
            Me.graHeader.Size = New System.Drawing.Size(520, 56)
            Me.graHeader.StartColor = System.Drawing.Color.PapayaWhip
            Me.graHeader.TabIndex = 0
            Me.graHeader.Title = "Checksum Verification"
            Me.graHeader.TitleBodyOffset = New System.Drawing.Point(12, 10)
            Me.graHeader.TitleFont = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
            '
            'txtFile
            '
            Me.txtFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.txtFile.Location = New System.Drawing.Point(12, 66)
            Me.txtFile.Name = "txtFile"
            Me.txtFile.Size = New System.Drawing.Size(406, 21)
            Me.txtFile.TabIndex = 1
            '
            'cmdFile
            '
            Me.cmdFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.cmdFile.Location = New System.Drawing.Point(424, 65)
            Me.cmdFile.Name = "cmdFile"
            Me.cmdFile.Size = New System.Drawing.Size(84, 23)
            Me.cmdFile.TabIndex = 2
            Me.cmdFile.Text = "Browse..."
            '
            'lvwList
            '
            Me.lvwList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.lvwList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colFile, Me.colStatus})
            Me.lvwList.FullRowSelect = True
            Me.lvwList.Location = New System.Drawing.Point(12, 96)
            Me.lvwList.Name = "lvwList"
            Me.lvwList.ShowItemToolTips = True
            Me.lvwList.Size = New System.Drawing.Size(496, 240)
            Me.lvwList.SmallImageList = Me.imlStatus
            Me.lvwList.TabIndex = 3
            Me.lvwList.View = System.Windows.Forms.View.Details
            '
            'colFile
            '
            Me.colFile.Text = "File"
            Me.colFile.Width = 340
            '
            'colStatus
            '
            Me.colStatus.Text = "Status"
            Me.colStatus.Width = 120
            '
            'imlStatus
            '
            Me.imlStatus.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
            Me.imlStatus.ImageSize = New System.Drawing.Size(16, 16)
            '
            'graFooter
            '
            Me.graFooter.Body = ""
            Me.graFooter.Dock = System.Windows.Forms.DockStyle.Bottom
            Me.graFooter.Location = New System.Drawing.Point(0, 344)
            Me.graFooter.Name = "graFooter"
            Me.graFooter.Size = New System.Drawing.Size(520, 38)
            Me.graFooter.TabIndex = 4
            Me.graFooter.Title = ""
            Me.graFooter.Button1Text = "Close"
            Me.graFooter.Button2Text = "Check"
            '
            'tmrClose
            '
            Me.tmrClose.Interval = 1000
            '
            'frmMain
            '
            Me.ClientSize = New System.Drawing.Size(520, 382)
            Me.Controls.Add(Me.lvwList)
            Me.Controls.Add(Me.cmdFile)
            Me.Controls.Add(Me.txtFile)
            Me.Controls.Add(Me.graFooter)
            Me.Controls.Add(Me.graHeader)
            Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.MinimumSize = New System.Drawing.Size(360, 260)
            Me.Name = "frmMain"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "Checksum Verification"
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

        Friend WithEvents graHeader As QC.Forms.Controls.GradientPanel
        Friend WithEvents txtFile As System.Windows.Forms.TextBox
        Friend WithEvents cmdFile As System.Windows.Forms.Button
        Friend WithEvents lvwList As QC.Forms.Controls.ListView
        Friend WithEvents colFile As System.Windows.Forms.ColumnHeader
        Friend WithEvents colStatus As System.Windows.Forms.ColumnHeader
        Friend WithEvents imlStatus As System.Windows.Forms.ImageList
        Friend WithEvents graFooter As QC.Forms.Controls.GradientPanel
        Friend WithEvents tmrClose As System.Windows.Forms.Timer

    End Class
End Namespace
