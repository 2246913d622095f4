<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SalesOrderForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SalesOrderForm))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.ToolStripContainer2 = New System.Windows.Forms.ToolStripContainer()
        Me.product_selected = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.matbuttons = New System.Windows.Forms.DataGridView()
        Me.promotion3 = New System.Windows.Forms.Button()
        Me.promotion2 = New System.Windows.Forms.Button()
        Me.promotion1 = New System.Windows.Forms.Button()
        Me.PictureBoxPromotions = New System.Windows.Forms.PictureBox()
        Me.salesdiagram = New System.Windows.Forms.PictureBox()
        Me.contacts = New System.Windows.Forms.DataGridView()
        Me.contactname = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.contacttitle = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.contactphone = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.contactemail = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.buttondisplayorder = New System.Windows.Forms.Button()
        Me.buttonchangeorder = New System.Windows.Forms.Button()
        Me.orders = New System.Windows.Forms.DataGridView()
        Me.ordervbeln = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.orderaudat = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ordernetwr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.orderauart = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.orderbstnk = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.buttoncreateorder = New System.Windows.Forms.Button()
        Me.percentage = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.product = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.netwr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.prodname = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.prodnumber = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ToolStripContainer1.SuspendLayout()
        Me.ToolStripContainer2.ContentPanel.SuspendLayout()
        Me.ToolStripContainer2.SuspendLayout()
        CType(Me.matbuttons, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxPromotions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.salesdiagram, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.contacts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.orders, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ToolStripContainer1
        '
        Me.ToolStripContainer1.ContentPanel.BackColor = System.Drawing.Color.LightPink
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(1046, 105)
        Me.ToolStripContainer1.Location = New System.Drawing.Point(-12, 1)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(1046, 130)
        Me.ToolStripContainer1.TabIndex = 1
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer2
        '
        '
        'ToolStripContainer2.ContentPanel
        '
        Me.ToolStripContainer2.ContentPanel.BackColor = System.Drawing.Color.White
        Me.ToolStripContainer2.ContentPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.product_selected)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.Label5)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.Label4)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.Label2)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.Label1)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.matbuttons)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.promotion3)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.promotion2)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.promotion1)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.PictureBoxPromotions)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.salesdiagram)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.contacts)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.buttondisplayorder)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.buttonchangeorder)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.orders)
        Me.ToolStripContainer2.ContentPanel.Controls.Add(Me.buttoncreateorder)
        Me.ToolStripContainer2.ContentPanel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripContainer2.ContentPanel.Size = New System.Drawing.Size(1516, 792)
        Me.ToolStripContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer2.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer2.Name = "ToolStripContainer2"
        Me.ToolStripContainer2.Size = New System.Drawing.Size(1516, 817)
        Me.ToolStripContainer2.TabIndex = 2
        Me.ToolStripContainer2.Text = "ToolStripContainer2"
        '
        'product_selected
        '
        Me.product_selected.AutoSize = True
        Me.product_selected.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.product_selected.Location = New System.Drawing.Point(495, 284)
        Me.product_selected.Name = "product_selected"
        Me.product_selected.Size = New System.Drawing.Size(27, 20)
        Me.product_selected.TabIndex = 38
        Me.product_selected.Text = "***"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(762, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(172, 16)
        Me.Label5.TabIndex = 37
        Me.Label5.Text = "(click to display sales chart)"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(486, 18)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(105, 20)
        Me.Label4.TabIndex = 36
        Me.Label4.Text = "Products sold"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(7, 284)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 20)
        Me.Label2.TabIndex = 34
        Me.Label2.Text = "Open Orders"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(7, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 20)
        Me.Label1.TabIndex = 33
        Me.Label1.Text = "Contacts"
        '
        'matbuttons
        '
        Me.matbuttons.AllowUserToAddRows = False
        Me.matbuttons.AllowUserToDeleteRows = False
        Me.matbuttons.AllowUserToResizeRows = False
        Me.matbuttons.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.matbuttons.BackgroundColor = System.Drawing.SystemColors.ButtonHighlight
        Me.matbuttons.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.matbuttons.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.matbuttons.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.percentage, Me.product, Me.netwr, Me.prodname, Me.prodnumber})
        Me.matbuttons.Location = New System.Drawing.Point(490, 48)
        Me.matbuttons.MultiSelect = False
        Me.matbuttons.Name = "matbuttons"
        Me.matbuttons.ReadOnly = True
        Me.matbuttons.RowHeadersVisible = False
        Me.matbuttons.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.matbuttons.Size = New System.Drawing.Size(463, 208)
        Me.matbuttons.TabIndex = 32
        '
        'promotion3
        '
        Me.promotion3.Location = New System.Drawing.Point(322, 621)
        Me.promotion3.Name = "promotion3"
        Me.promotion3.Size = New System.Drawing.Size(140, 24)
        Me.promotion3.TabIndex = 31
        Me.promotion3.Text = "Fidelity 3 years"
        Me.promotion3.UseVisualStyleBackColor = True
        '
        'promotion2
        '
        Me.promotion2.Location = New System.Drawing.Point(324, 591)
        Me.promotion2.Name = "promotion2"
        Me.promotion2.Size = New System.Drawing.Size(138, 24)
        Me.promotion2.TabIndex = 30
        Me.promotion2.Text = "Fidelity 2 years"
        Me.promotion2.UseVisualStyleBackColor = True
        '
        'promotion1
        '
        Me.promotion1.Location = New System.Drawing.Point(324, 561)
        Me.promotion1.Name = "promotion1"
        Me.promotion1.Size = New System.Drawing.Size(139, 24)
        Me.promotion1.TabIndex = 29
        Me.promotion1.Text = "Winter Package"
        Me.promotion1.UseVisualStyleBackColor = True
        '
        'PictureBoxPromotions
        '
        Me.PictureBoxPromotions.BackColor = System.Drawing.Color.WhiteSmoke
        Me.PictureBoxPromotions.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBoxPromotions.Image = CType(resources.GetObject("PictureBoxPromotions.Image"), System.Drawing.Image)
        Me.PictureBoxPromotions.Location = New System.Drawing.Point(199, 556)
        Me.PictureBoxPromotions.Name = "PictureBoxPromotions"
        Me.PictureBoxPromotions.Size = New System.Drawing.Size(275, 103)
        Me.PictureBoxPromotions.TabIndex = 28
        Me.PictureBoxPromotions.TabStop = False
        '
        'salesdiagram
        '
        Me.salesdiagram.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.salesdiagram.Location = New System.Drawing.Point(490, 310)
        Me.salesdiagram.Name = "salesdiagram"
        Me.salesdiagram.Padding = New System.Windows.Forms.Padding(1)
        Me.salesdiagram.Size = New System.Drawing.Size(463, 227)
        Me.salesdiagram.TabIndex = 24
        Me.salesdiagram.TabStop = False
        '
        'contacts
        '
        Me.contacts.AllowUserToAddRows = False
        Me.contacts.AllowUserToDeleteRows = False
        Me.contacts.AllowUserToOrderColumns = True
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.contacts.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.contacts.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.contacts.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.Sienna
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Maroon
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.contacts.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.contacts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.contacts.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.contactname, Me.contacttitle, Me.contactphone, Me.contactemail})
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.contacts.DefaultCellStyle = DataGridViewCellStyle3
        Me.contacts.GridColor = System.Drawing.SystemColors.ControlLight
        Me.contacts.Location = New System.Drawing.Point(11, 48)
        Me.contacts.MultiSelect = False
        Me.contacts.Name = "contacts"
        Me.contacts.ReadOnly = True
        Me.contacts.RowHeadersVisible = False
        Me.contacts.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.contacts.Size = New System.Drawing.Size(463, 208)
        Me.contacts.TabIndex = 23
        '
        'contactname
        '
        Me.contactname.DataPropertyName = " "
        Me.contactname.Frozen = True
        Me.contactname.HeaderText = "Contact name"
        Me.contactname.Name = "contactname"
        Me.contactname.ReadOnly = True
        Me.contactname.Width = 115
        '
        'contacttitle
        '
        Me.contacttitle.HeaderText = "Title"
        Me.contacttitle.Name = "contacttitle"
        Me.contacttitle.ReadOnly = True
        Me.contacttitle.Width = 59
        '
        'contactphone
        '
        Me.contactphone.HeaderText = "Phone"
        Me.contactphone.Name = "contactphone"
        Me.contactphone.ReadOnly = True
        Me.contactphone.Width = 72
        '
        'contactemail
        '
        Me.contactemail.HeaderText = "Email"
        Me.contactemail.Name = "contactemail"
        Me.contactemail.ReadOnly = True
        Me.contactemail.Width = 67
        '
        'buttondisplayorder
        '
        Me.buttondisplayorder.Location = New System.Drawing.Point(214, 281)
        Me.buttondisplayorder.Name = "buttondisplayorder"
        Me.buttondisplayorder.Size = New System.Drawing.Size(122, 24)
        Me.buttondisplayorder.TabIndex = 10
        Me.buttondisplayorder.Text = "Display order"
        Me.buttondisplayorder.UseVisualStyleBackColor = True
        '
        'buttonchangeorder
        '
        Me.buttonchangeorder.Location = New System.Drawing.Point(342, 281)
        Me.buttonchangeorder.Name = "buttonchangeorder"
        Me.buttonchangeorder.Size = New System.Drawing.Size(132, 23)
        Me.buttonchangeorder.TabIndex = 9
        Me.buttonchangeorder.Text = "Change order"
        Me.buttonchangeorder.UseVisualStyleBackColor = True
        '
        'orders
        '
        Me.orders.AllowUserToAddRows = False
        Me.orders.AllowUserToDeleteRows = False
        Me.orders.AllowUserToOrderColumns = True
        Me.orders.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.orders.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.Sienna
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.White
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.orders.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.orders.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.orders.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ordervbeln, Me.orderaudat, Me.ordernetwr, Me.orderauart, Me.orderbstnk})
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.orders.DefaultCellStyle = DataGridViewCellStyle5
        Me.orders.GridColor = System.Drawing.SystemColors.ControlLight
        Me.orders.Location = New System.Drawing.Point(11, 310)
        Me.orders.MultiSelect = False
        Me.orders.Name = "orders"
        Me.orders.ReadOnly = True
        Me.orders.RowHeadersVisible = False
        Me.orders.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.orders.Size = New System.Drawing.Size(463, 230)
        Me.orders.TabIndex = 4
        '
        'ordervbeln
        '
        Me.ordervbeln.Frozen = True
        Me.ordervbeln.HeaderText = "Order"
        Me.ordervbeln.Name = "ordervbeln"
        Me.ordervbeln.ReadOnly = True
        Me.ordervbeln.Width = 67
        '
        'orderaudat
        '
        Me.orderaudat.HeaderText = "Date"
        Me.orderaudat.Name = "orderaudat"
        Me.orderaudat.ReadOnly = True
        Me.orderaudat.Width = 62
        '
        'ordernetwr
        '
        Me.ordernetwr.HeaderText = "Value"
        Me.ordernetwr.Name = "ordernetwr"
        Me.ordernetwr.ReadOnly = True
        Me.ordernetwr.Width = 68
        '
        'orderauart
        '
        Me.orderauart.HeaderText = "Type"
        Me.orderauart.Name = "orderauart"
        Me.orderauart.ReadOnly = True
        Me.orderauart.Width = 65
        '
        'orderbstnk
        '
        Me.orderbstnk.HeaderText = "Cust. Ord. No."
        Me.orderbstnk.Name = "orderbstnk"
        Me.orderbstnk.ReadOnly = True
        Me.orderbstnk.ToolTipText = "Customer Order Number"
        Me.orderbstnk.Width = 114
        '
        'buttoncreateorder
        '
        Me.buttoncreateorder.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.buttoncreateorder.ForeColor = System.Drawing.SystemColors.GrayText
        Me.buttoncreateorder.Location = New System.Drawing.Point(15, 556)
        Me.buttoncreateorder.Name = "buttoncreateorder"
        Me.buttoncreateorder.Size = New System.Drawing.Size(168, 103)
        Me.buttoncreateorder.TabIndex = 3
        Me.buttoncreateorder.Text = "Create Standard Order"
        Me.buttoncreateorder.UseVisualStyleBackColor = True
        '
        'percentage
        '
        Me.percentage.HeaderText = "%"
        Me.percentage.Name = "percentage"
        Me.percentage.ReadOnly = True
        Me.percentage.Width = 45
        '
        'product
        '
        Me.product.HeaderText = "Product"
        Me.product.Name = "product"
        Me.product.ReadOnly = True
        Me.product.Width = 79
        '
        'netwr
        '
        Me.netwr.HeaderText = "5year total"
        Me.netwr.Name = "netwr"
        Me.netwr.ReadOnly = True
        Me.netwr.Width = 95
        '
        'prodname
        '
        Me.prodname.HeaderText = "Product Name"
        Me.prodname.Name = "prodname"
        Me.prodname.ReadOnly = True
        Me.prodname.Width = 119
        '
        'prodnumber
        '
        Me.prodnumber.HeaderText = "Product number (internal)"
        Me.prodnumber.Name = "prodnumber"
        Me.prodnumber.ReadOnly = True
        Me.prodnumber.Visible = False
        Me.prodnumber.Width = 181
        '
        'SalesOrderForm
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
        Me.Name = "SalesOrderForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "menu1"
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.ToolStripContainer2.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer2.ContentPanel.PerformLayout()
        Me.ToolStripContainer2.ResumeLayout(False)
        Me.ToolStripContainer2.PerformLayout()
        CType(Me.matbuttons, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxPromotions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.salesdiagram, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.contacts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.orders, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolStripContainer1 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents ToolStripContainer2 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents buttoncreateorder As System.Windows.Forms.Button
    Friend WithEvents orders As System.Windows.Forms.DataGridView
    Friend WithEvents buttondisplayorder As System.Windows.Forms.Button
    Friend WithEvents buttonchangeorder As System.Windows.Forms.Button
    Friend WithEvents ordernumber As System.Windows.Forms.TextBox
    Friend WithEvents salesdiagram As System.Windows.Forms.PictureBox
    Friend WithEvents contacts As System.Windows.Forms.DataGridView
    Friend WithEvents contactname As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents contacttitle As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents contactphone As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents contactemail As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ordervbeln As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents orderaudat As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ordernetwr As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents orderauart As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents orderbstnk As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents promotion1 As System.Windows.Forms.Button
    Friend WithEvents PictureBoxPromotions As System.Windows.Forms.PictureBox
    Friend WithEvents promotion3 As System.Windows.Forms.Button
    Friend WithEvents promotion2 As System.Windows.Forms.Button
    Friend WithEvents matbuttons As System.Windows.Forms.DataGridView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents product_selected As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents percentage As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents product As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents netwr As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents prodname As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents prodnumber As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
