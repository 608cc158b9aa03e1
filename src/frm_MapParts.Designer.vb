<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frm_MapParts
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Frm_MapParts))
        Me.GridParts = New System.Windows.Forms.DataGridView()
        Me.ItemNum = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Sticker = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ItemName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColorName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ItemType = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LocationName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Qty = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BLItemType = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.BLItemNum = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BLItemName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lbl_Why = New System.Windows.Forms.Label()
        Me.lbl_Header = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lbl_Fix = New System.Windows.Forms.Label()
        Me.lbl_How = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Btn_Update = New System.Windows.Forms.Button()
        Me.Chk_ExcludeZero = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.GridParts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GridParts
        '
        Me.GridParts.AllowUserToAddRows = False
        Me.GridParts.AllowUserToDeleteRows = False
        Me.GridParts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.GridParts.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ItemNum, Me.Sticker, Me.ItemName, Me.ColorName, Me.ItemType, Me.LocationName, Me.Qty, Me.BLItemType, Me.BLItemNum, Me.BLItemName})
        Me.GridParts.Location = New System.Drawing.Point(12, 191)
        Me.GridParts.Name = "GridParts"
        Me.GridParts.RowHeadersVisible = False
        Me.GridParts.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.GridParts.Size = New System.Drawing.Size(1169, 328)
        Me.GridParts.TabIndex = 0
        '
        'ItemNum
        '
        Me.ItemNum.DataPropertyName = "ItemNum"
        Me.ItemNum.HeaderText = "Item Number"
        Me.ItemNum.Name = "ItemNum"
        Me.ItemNum.ReadOnly = True
        Me.ItemNum.Width = 75
        '
        'Sticker
        '
        Me.Sticker.DataPropertyName = "Sticker"
        Me.Sticker.HeaderText = "Sticker"
        Me.Sticker.Name = "Sticker"
        Me.Sticker.ReadOnly = True
        Me.Sticker.Width = 70
        '
        'ItemName
        '
        Me.ItemName.DataPropertyName = "ItemName"
        Me.ItemName.HeaderText = "Item Name (from Rebrickable)"
        Me.ItemName.Name = "ItemName"
        Me.ItemName.ReadOnly = True
        Me.ItemName.Width = 232
        '
        'ColorName
        '
        Me.ColorName.DataPropertyName = "ColorName"
        Me.ColorName.HeaderText = "Color"
        Me.ColorName.Name = "ColorName"
        Me.ColorName.ReadOnly = True
        '
        'ItemType
        '
        Me.ItemType.DataPropertyName = "ItemType"
        Me.ItemType.HeaderText = "Type"
        Me.ItemType.Name = "ItemType"
        Me.ItemType.ReadOnly = True
        Me.ItemType.Width = 40
        '
        'LocationName
        '
        Me.LocationName.DataPropertyName = "LocationName"
        Me.LocationName.HeaderText = "In Storage Location"
        Me.LocationName.Name = "LocationName"
        Me.LocationName.ReadOnly = True
        Me.LocationName.Width = 200
        '
        'Qty
        '
        Me.Qty.DataPropertyName = "Qty"
        Me.Qty.HeaderText = "Quantity"
        Me.Qty.Name = "Qty"
        Me.Qty.ReadOnly = True
        Me.Qty.Width = 65
        '
        'BLItemType
        '
        Me.BLItemType.HeaderText = "BL Type"
        Me.BLItemType.Items.AddRange(New Object() {"PART", "MINIFIG", "SET", "GEAR"})
        Me.BLItemType.Name = "BLItemType"
        Me.BLItemType.Width = 75
        '
        'BLItemNum
        '
        Me.BLItemNum.HeaderText = "BL Item Number"
        Me.BLItemNum.Name = "BLItemNum"
        Me.BLItemNum.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.BLItemNum.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.BLItemNum.Width = 130
        '
        'BLItemName
        '
        Me.BLItemName.HeaderText = "BrickLink Item Name"
        Me.BLItemName.Name = "BLItemName"
        Me.BLItemName.ReadOnly = True
        Me.BLItemName.Width = 160
        '
        'lbl_Why
        '
        Me.lbl_Why.Font = New System.Drawing.Font("Calibri", 12.0!)
        Me.lbl_Why.Location = New System.Drawing.Point(88, 45)
        Me.lbl_Why.Name = "lbl_Why"
        Me.lbl_Why.Size = New System.Drawing.Size(993, 46)
        Me.lbl_Why.TabIndex = 1
        Me.lbl_Why.Text = "Because"
        '
        'lbl_Header
        '
        Me.lbl_Header.AutoSize = True
        Me.lbl_Header.Font = New System.Drawing.Font("Calibri", 16.0!, System.Drawing.FontStyle.Bold)
        Me.lbl_Header.Location = New System.Drawing.Point(12, 9)
        Me.lbl_Header.Name = "lbl_Header"
        Me.lbl_Header.Size = New System.Drawing.Size(759, 27)
        Me.lbl_Header.TabIndex = 2
        Me.lbl_Header.Text = "BrickTrac was unable to automatically convert some of your parts to BrickLink IDs" &
    ""
        Me.lbl_Header.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Calibri", 16.0!, System.Drawing.FontStyle.Bold)
        Me.Label2.Location = New System.Drawing.Point(18, 45)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 27)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Why?"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Calibri", 16.0!, System.Drawing.FontStyle.Bold)
        Me.Label3.Location = New System.Drawing.Point(18, 93)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(186, 27)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Do I Need to Fix It?"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbl_Fix
        '
        Me.lbl_Fix.Font = New System.Drawing.Font("Calibri", 12.0!)
        Me.lbl_Fix.Location = New System.Drawing.Point(210, 93)
        Me.lbl_Fix.Name = "lbl_Fix"
        Me.lbl_Fix.Size = New System.Drawing.Size(871, 46)
        Me.lbl_Fix.TabIndex = 5
        Me.lbl_Fix.Text = "Yes"
        '
        'lbl_How
        '
        Me.lbl_How.Font = New System.Drawing.Font("Calibri", 12.0!)
        Me.lbl_How.Location = New System.Drawing.Point(92, 139)
        Me.lbl_How.Name = "lbl_How"
        Me.lbl_How.Size = New System.Drawing.Size(989, 49)
        Me.lbl_How.TabIndex = 7
        Me.lbl_How.Text = "This"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Calibri", 16.0!, System.Drawing.FontStyle.Bold)
        Me.Label4.Location = New System.Drawing.Point(18, 139)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(64, 27)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "How?"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Btn_Update
        '
        Me.Btn_Update.Font = New System.Drawing.Font("Calibri", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Btn_Update.Location = New System.Drawing.Point(899, 526)
        Me.Btn_Update.Name = "Btn_Update"
        Me.Btn_Update.Size = New System.Drawing.Size(249, 65)
        Me.Btn_Update.TabIndex = 8
        Me.Btn_Update.Tag = "0"
        Me.Btn_Update.Text = "Update Items"
        Me.Btn_Update.UseVisualStyleBackColor = True
        '
        'Chk_ExcludeZero
        '
        Me.Chk_ExcludeZero.AutoSize = True
        Me.Chk_ExcludeZero.Checked = True
        Me.Chk_ExcludeZero.CheckState = System.Windows.Forms.CheckState.Checked
        Me.Chk_ExcludeZero.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Chk_ExcludeZero.Location = New System.Drawing.Point(12, 536)
        Me.Chk_ExcludeZero.Name = "Chk_ExcludeZero"
        Me.Chk_ExcludeZero.Size = New System.Drawing.Size(196, 23)
        Me.Chk_ExcludeZero.TabIndex = 9
        Me.Chk_ExcludeZero.Tag = "1"
        Me.Chk_ExcludeZero.Text = "Exclude 0-quantity Items"
        Me.Chk_ExcludeZero.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Calibri", 12.0!)
        Me.Label1.Location = New System.Drawing.Point(12, 556)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(488, 78)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = resources.GetString("Label1.Text")
        '
        'Frm_MapParts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1193, 643)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Chk_ExcludeZero)
        Me.Controls.Add(Me.Btn_Update)
        Me.Controls.Add(Me.lbl_How)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lbl_Fix)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lbl_Header)
        Me.Controls.Add(Me.lbl_Why)
        Me.Controls.Add(Me.GridParts)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Frm_MapParts"
        Me.Text = "Identify Unmatched Items"
        CType(Me.GridParts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents GridParts As DataGridView
    Friend WithEvents lbl_Why As Label
    Friend WithEvents lbl_Header As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents lbl_Fix As Label
    Friend WithEvents lbl_How As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Btn_Update As Button
    Friend WithEvents ItemNum As DataGridViewTextBoxColumn
    Friend WithEvents Sticker As DataGridViewTextBoxColumn
    Friend WithEvents ItemName As DataGridViewTextBoxColumn
    Friend WithEvents ColorName As DataGridViewTextBoxColumn
    Friend WithEvents ItemType As DataGridViewTextBoxColumn
    Friend WithEvents LocationName As DataGridViewTextBoxColumn
    Friend WithEvents Qty As DataGridViewTextBoxColumn
    Friend WithEvents BLItemType As DataGridViewComboBoxColumn
    Friend WithEvents BLItemNum As DataGridViewTextBoxColumn
    Friend WithEvents BLItemName As DataGridViewTextBoxColumn
    Friend WithEvents Chk_ExcludeZero As CheckBox
    Friend WithEvents Label1 As Label
End Class
