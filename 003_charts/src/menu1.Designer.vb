<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class menu1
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
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.newOrder = New System.Windows.Forms.Button()
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.ToolStripContainer2 = New System.Windows.Forms.ToolStripContainer()
        Me.search = New System.Windows.Forms.Button()
        Me.buttondisplaycustomer = New System.Windows.Forms.Button()
        Me.salesdiagram = New System.Windows.Forms.PictureBox()
        Me.contacts = New System.Windows.Forms.DataGridView()
        Me.contactname = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.contacttitle = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.contactphone = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.contactemail = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.address = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.accountnumber = New System.Windows.Forms.TextBox()
        Me.buttonaccount = New System.Windows.Forms.Button()
        Me.ordernumber = New System.Windows.Forms.TextBox()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.aufnr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.audat = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.value = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.itms = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ShapeContainer1 = New Microsoft.VisualBasic.PowerPacks.ShapeContainer()
        Me.rect_customerinfo = New Microsoft.VisualBasic.PowerPacks.RectangleShape()
        Me.RectangleShape1 = New Microsoft.VisualBasic.PowerPacks.RectangleShape()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.ToolStripContainer2.ContentPanel.SuspendLayout()
        Me.ToolStripContainer2.SuspendLayout()
        CType(Me.salesdiagram, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.contacts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'newOrder
        '
        Me.newOrder.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.newOrder.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.newOrder.Location = New System.Drawing.Point(25, 12)
        Me.newOrder.Margin = New System.Windows.Forms.Padding(4)
        Me.newOrder.Name = "newOrder"
        Me.newOrder.Size = New System.Drawing.Size(182, 32)
        Me.newOrder.TabIndex = 0
        Me.newOrder.Text = "Create Order"
        Me.newOrder.UseVisualStyleBackColor = True
        '
        'ToolStripContainer1
        '
        Me.ToolStripContainer1.ContentPanel.BackColor = System.Drawing.Color.LightPink
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.newOrder)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(1046, 105)
        Me.ToolStripContainer1.Location = New System.Drawing.Point(-12, 1)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(1046, 130)
        Me.ToolStripContainer1.TabIndex = 1
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer2
        '
        Me.ToolStripContainer2.ContentPanel.BackColor = System.Drawing.Color.White
        Me.ToolStripContainer2.ContentPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.ProgressBar1)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.search)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.buttondisplaycustomer)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.salesdiagram)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.contacts)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.address)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.Label3)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.accountnumber)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.buttonaccount)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.ordernumber)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.ComboBox1)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.Button6)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.Button5)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.DataGridView1)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.Button1)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.Label1)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.ShapeContainer1)
        Me.ToolStripContainer2.ContentPanel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripContainer2.ContentPanel.Size = New System.Drawing.Size(1516, 792)
        Me.ToolStripContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer2.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer2.Name = "ToolStripContainer2"
        Me.ToolStripContainer2.Size = New System.Drawing.Size(1516, 817)
        Me.ToolStripContainer2.TabIndex = 2
        Me.ToolStripContainer2.Text = "ToolStripContainer2"
        '
        'search
        '
        Me.search.Location = New System.Drawing.Point(295, 53)
        Me.search.Name = "search"
        Me.search.Size = New System.Drawing.Size(129, 24)
        Me.search.TabIndex = 26
        Me.search.Text = "Search customer"
        Me.search.UseVisualStyleBackColor = True
        '
        'buttondisplaycustomer
        '
        Me.buttondisplaycustomer.Location = New System.Drawing.Point(295, 96)
        Me.buttondisplaycustomer.Name = "buttondisplaycustomer"
        Me.buttondisplaycustomer.Size = New System.Drawing.Size(129, 24)
        Me.buttondisplaycustomer.TabIndex = 25
        Me.buttondisplaycustomer.Text = "Display in XD03"
        Me.buttondisplaycustomer.UseVisualStyleBackColor = True
        '
        'salesdiagram
        '
        Me.salesdiagram.Location = New System.Drawing.Point(14, 191)
        Me.salesdiagram.Name = "salesdiagram"
        Me.salesdiagram.Padding = New System.Windows.Forms.Padding(1)
        Me.salesdiagram.Size = New System.Drawing.Size(257, 135)
        Me.salesdiagram.TabIndex = 24
        Me.salesdiagram.TabStop = False
        '
        'contacts
        '
        Me.contacts.AllowUserToAddRows = False
        Me.contacts.AllowUserToDeleteRows = False
        Me.contacts.AllowUserToOrderColumns = True
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.contacts.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle8
        Me.contacts.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = System.Drawing.Color.MidnightBlue
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.Color.White
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.Color.Maroon
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.contacts.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.contacts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.contacts.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.contactname, Me.contacttitle, Me.contactphone, Me.contactemail})
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.contacts.DefaultCellStyle = DataGridViewCellStyle10
        Me.contacts.GridColor = System.Drawing.SystemColors.ControlLight
        Me.contacts.Location = New System.Drawing.Point(14, 332)
        Me.contacts.MultiSelect = False
        Me.contacts.Name = "contacts"
        Me.contacts.ReadOnly = True
        Me.contacts.RowHeadersVisible = False
        Me.contacts.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.contacts.Size = New System.Drawing.Size(458, 219)
        Me.contacts.TabIndex = 23
        '
        'contactname
        '
        Me.contactname.DataPropertyName = " "
        Me.contactname.Frozen = True
        Me.contactname.HeaderText = "Contact name"
        Me.contactname.Name = "contactname"
        Me.contactname.ReadOnly = True
        Me.contactname.Width = 98
        '
        'contacttitle
        '
        Me.contacttitle.HeaderText = "Title"
        Me.contacttitle.Name = "contacttitle"
        Me.contacttitle.ReadOnly = True
        Me.contacttitle.Width = 52
        '
        'contactphone
        '
        Me.contactphone.HeaderText = "Phone"
        Me.contactphone.Name = "contactphone"
        Me.contactphone.ReadOnly = True
        Me.contactphone.Width = 63
        '
        'contactemail
        '
        Me.contactemail.HeaderText = "Email"
        Me.contactemail.Name = "contactemail"
        Me.contactemail.ReadOnly = True
        Me.contactemail.Width = 57
        '
        'address
        '
        Me.address.BackColor = System.Drawing.Color.White
        Me.address.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.address.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.address.Location = New System.Drawing.Point(14, 81)
        Me.address.Multiline = True
        Me.address.Name = "address"
        Me.address.Size = New System.Drawing.Size(257, 104)
        Me.address.TabIndex = 19
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.GrayText
        Me.Label3.Location = New System.Drawing.Point(499, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(124, 16)
        Me.Label3.TabIndex = 18
        Me.Label3.Text = "Customer Orders"
        '
        'accountnumber
        '
        Me.accountnumber.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.accountnumber.Location = New System.Drawing.Point(171, 53)
        Me.accountnumber.Name = "accountnumber"
        Me.accountnumber.Size = New System.Drawing.Size(100, 22)
        Me.accountnumber.TabIndex = 15
        Me.accountnumber.WordWrap = False
        '
        'buttonaccount
        '
        Me.buttonaccount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.buttonaccount.Location = New System.Drawing.Point(14, 51)
        Me.buttonaccount.Name = "buttonaccount"
        Me.buttonaccount.Size = New System.Drawing.Size(151, 24)
        Me.buttonaccount.TabIndex = 4
        Me.buttonaccount.Text = "Read customer data"
        Me.buttonaccount.UseVisualStyleBackColor = True
        '
        'ordernumber
        '
        Me.ordernumber.Location = New System.Drawing.Point(725, 163)
        Me.ordernumber.Name = "ordernumber"
        Me.ordernumber.Size = New System.Drawing.Size(99, 22)
        Me.ordernumber.TabIndex = 12
        '
        'ComboBox1
        '
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(619, 54)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(243, 24)
        Me.ComboBox1.TabIndex = 11
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(513, 161)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(100, 24)
        Me.Button6.TabIndex = 10
        Me.Button6.Text = "Display order"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(619, 161)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(100, 24)
        Me.Button5.TabIndex = 9
        Me.Button5.Text = "Change order"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToOrderColumns = True
        Me.DataGridView1.BackgroundColor = System.Drawing.SystemColors.ControlLight
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.DarkOliveGreen
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.White
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.aufnr, Me.audat, Me.value, Me.itms})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView1.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridView1.GridColor = System.Drawing.SystemColors.ControlLight
        Me.DataGridView1.Location = New System.Drawing.Point(513, 191)
        Me.DataGridView1.MultiSelect = False
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView1.Size = New System.Drawing.Size(453, 360)
        Me.DataGridView1.TabIndex = 4
        '
        'aufnr
        '
        Me.aufnr.Frozen = True
        Me.aufnr.HeaderText = "Order"
        Me.aufnr.Name = "aufnr"
        Me.aufnr.ReadOnly = True
        Me.aufnr.Width = 80
        '
        'audat
        '
        Me.audat.HeaderText = "Date"
        Me.audat.Name = "audat"
        Me.audat.ReadOnly = True
        Me.audat.Width = 60
        '
        'value
        '
        Me.value.HeaderText = "Value"
        Me.value.Name = "value"
        Me.value.ReadOnly = True
        Me.value.Width = 80
        '
        'itms
        '
        Me.itms.HeaderText = "Items"
        Me.itms.Name = "itms"
        Me.itms.Width = 500
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(513, 53)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(100, 24)
        Me.Button1.TabIndex = 3
        Me.Button1.Text = "Create Order"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.GrayText
        Me.Label1.Location = New System.Drawing.Point(11, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Customer"
        '
        'ShapeContainer1
        '
        Me.ShapeContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ShapeContainer1.Margin = New System.Windows.Forms.Padding(0)
        Me.ShapeContainer1.Name = "ShapeContainer1"
        Me.ShapeContainer1.Shapes.AddRange(New Microsoft.VisualBasic.PowerPacks.Shape() {Me.rect_customerinfo, Me.RectangleShape1})
        Me.ShapeContainer1.Size = New System.Drawing.Size(1514, 790)
        Me.ShapeContainer1.TabIndex = 2
        Me.ShapeContainer1.TabStop = False
        '
        'rect_customerinfo
        '
        Me.rect_customerinfo.BackColor = System.Drawing.Color.WhiteSmoke
        Me.rect_customerinfo.BorderColor = System.Drawing.Color.Silver
        Me.rect_customerinfo.CornerRadius = 8
        Me.rect_customerinfo.FillColor = System.Drawing.Color.White
        Me.rect_customerinfo.FillGradientColor = System.Drawing.Color.Wheat
        Me.rect_customerinfo.FillGradientStyle = Microsoft.VisualBasic.PowerPacks.FillGradientStyle.Vertical
        Me.rect_customerinfo.FillStyle = Microsoft.VisualBasic.PowerPacks.FillStyle.Solid
        Me.rect_customerinfo.Location = New System.Drawing.Point(503, 42)
        Me.rect_customerinfo.Name = "rect_customerinfo"
        Me.rect_customerinfo.Size = New System.Drawing.Size(474, 516)
        '
        'RectangleShape1
        '
        Me.RectangleShape1.BackColor = System.Drawing.Color.WhiteSmoke
        Me.RectangleShape1.BorderColor = System.Drawing.Color.Silver
        Me.RectangleShape1.CornerRadius = 8
        Me.RectangleShape1.FillColor = System.Drawing.Color.White
        Me.RectangleShape1.FillGradientColor = System.Drawing.Color.Wheat
        Me.RectangleShape1.FillGradientStyle = Microsoft.VisualBasic.PowerPacks.FillGradientStyle.Vertical
        Me.RectangleShape1.FillStyle = Microsoft.VisualBasic.PowerPacks.FillStyle.Solid
        Me.RectangleShape1.Location = New System.Drawing.Point(7, 41)
        Me.RectangleShape1.Name = "RectangleShape1"
        Me.RectangleShape1.Size = New System.Drawing.Size(472, 516)
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(14, 7)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(964, 10)
        Me.ProgressBar1.TabIndex = 27
        '
        'menu1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1516, 817)
        Me.Controls.Add(Me.ToolStripContainer2)
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, CType(((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic) _
                Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "menu1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "menu1"
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.ToolStripContainer2.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer2.ContentPanel.PerformLayout()
        Me.ToolStripContainer2.ResumeLayout(False)
        Me.ToolStripContainer2.PerformLayout()
        CType(Me.salesdiagram, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.contacts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents newOrder As System.Windows.Forms.Button
    Friend WithEvents ToolStripContainer1 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents ToolStripContainer2 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ShapeContainer1 As Microsoft.VisualBasic.PowerPacks.ShapeContainer
    Friend WithEvents RectangleShape1 As Microsoft.VisualBasic.PowerPacks.RectangleShape
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents aufnr As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents audat As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents value As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents itms As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents accountnumber As System.Windows.Forms.TextBox
    Friend WithEvents buttonaccount As System.Windows.Forms.Button
    Friend WithEvents ordernumber As System.Windows.Forms.TextBox
    Friend WithEvents rect_customerinfo As Microsoft.VisualBasic.PowerPacks.RectangleShape
    Friend WithEvents buttondisplaycustomer As System.Windows.Forms.Button
    Friend WithEvents salesdiagram As System.Windows.Forms.PictureBox
    Friend WithEvents contacts As System.Windows.Forms.DataGridView
    Friend WithEvents address As System.Windows.Forms.TextBox
    Friend WithEvents search As System.Windows.Forms.Button
    Friend WithEvents contactname As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents contacttitle As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents contactphone As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents contactemail As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
End Class
