<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fDriverFilters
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
        Me.cbControlSet = New System.Windows.Forms.ComboBox
        Me.lvFilters = New System.Windows.Forms.ListView
        Me.chDevice = New System.Windows.Forms.ColumnHeader
        Me.chLowerFilters = New System.Windows.Forms.ColumnHeader
        Me.chUpperFilters = New System.Windows.Forms.ColumnHeader
        Me.SuspendLayout()
        '
        'cbControlSet
        '
        Me.cbControlSet.Dock = System.Windows.Forms.DockStyle.Top
        Me.cbControlSet.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbControlSet.FormattingEnabled = True
        Me.cbControlSet.Location = New System.Drawing.Point(0, 0)
        Me.cbControlSet.Name = "cbControlSet"
        Me.cbControlSet.Size = New System.Drawing.Size(627, 21)
        Me.cbControlSet.TabIndex = 1
        '
        'lvFilters
        '
        Me.lvFilters.AllowColumnReorder = True
        Me.lvFilters.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chDevice, Me.chLowerFilters, Me.chUpperFilters})
        Me.lvFilters.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvFilters.FullRowSelect = True
        Me.lvFilters.Location = New System.Drawing.Point(0, 21)
        Me.lvFilters.MultiSelect = False
        Me.lvFilters.Name = "lvFilters"
        Me.lvFilters.Size = New System.Drawing.Size(627, 702)
        Me.lvFilters.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvFilters.TabIndex = 0
        Me.lvFilters.UseCompatibleStateImageBehavior = False
        Me.lvFilters.View = System.Windows.Forms.View.Details
        '
        'chDevice
        '
        Me.chDevice.Text = "Device"
        Me.chDevice.Width = 250
        '
        'chLowerFilters
        '
        Me.chLowerFilters.Text = "Lower Filters"
        Me.chLowerFilters.Width = 175
        '
        'chUpperFilters
        '
        Me.chUpperFilters.Text = "Upper Filters"
        Me.chUpperFilters.Width = 175
        '
        'fDriverFilters
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(627, 723)
        Me.Controls.Add(Me.lvFilters)
        Me.Controls.Add(Me.cbControlSet)
        Me.Name = "fDriverFilters"
        Me.Text = "Driver Filters"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cbControlSet As System.Windows.Forms.ComboBox
    Friend WithEvents lvFilters As System.Windows.Forms.ListView
    Friend WithEvents chDevice As System.Windows.Forms.ColumnHeader
    Friend WithEvents chLowerFilters As System.Windows.Forms.ColumnHeader
    Friend WithEvents chUpperFilters As System.Windows.Forms.ColumnHeader

End Class
