Partial Class frmOrder
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents Item As System.Windows.Forms.ColumnHeader
    Friend WithEvents Price As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblInmate As System.Windows.Forms.Label
    Friend WithEvents lblTotal As System.Windows.Forms.Label
    Friend WithEvents Quantity As System.Windows.Forms.ColumnHeader
    Friend WithEvents upc As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblTotalPrice As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblRemoveMode As System.Windows.Forms.Label
    Friend WithEvents TaxRate As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblTax As System.Windows.Forms.Label
    Friend WithEvents lblTotalTax As System.Windows.Forms.Label
    Friend WithEvents timInfoPanelCrit As System.Windows.Forms.Timer
    Friend WithEvents timInfoPanel As System.Windows.Forms.Timer
    Friend WithEvents lblSubTotal As System.Windows.Forms.Label
    Friend WithEvents lblSubTotalValue As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblBegBal As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblEndBal As System.Windows.Forms.Label
    Friend WithEvents timRelocate As System.Windows.Forms.Timer
    Friend WithEvents lblTotalQty As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ListView1 = New System.Windows.Forms.ListView
        Me.Quantity = New System.Windows.Forms.ColumnHeader
        Me.Item = New System.Windows.Forms.ColumnHeader
        Me.Price = New System.Windows.Forms.ColumnHeader
        Me.upc = New System.Windows.Forms.ColumnHeader
        Me.TaxRate = New System.Windows.Forms.ColumnHeader
        Me.lblTotal = New System.Windows.Forms.Label
        Me.lblTotalPrice = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lblRemoveMode = New System.Windows.Forms.Label
        Me.lblTax = New System.Windows.Forms.Label
        Me.lblTotalTax = New System.Windows.Forms.Label
        Me.timInfoPanelCrit = New System.Windows.Forms.Timer
        Me.timInfoPanel = New System.Windows.Forms.Timer
        Me.lblSubTotal = New System.Windows.Forms.Label
        Me.lblSubTotalValue = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblBegBal = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.lblEndBal = New System.Windows.Forms.Label
        Me.lblTotalQty = New System.Windows.Forms.Label
        Me.timRelocate = New System.Windows.Forms.Timer
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListView1
        '
        Me.ListView1.Columns.Add(Me.Quantity)
        Me.ListView1.Columns.Add(Me.Item)
        Me.ListView1.Columns.Add(Me.Price)
        Me.ListView1.Columns.Add(Me.upc)
        Me.ListView1.Columns.Add(Me.TaxRate)
        Me.ListView1.FullRowSelect = True
        Me.ListView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.ListView1.Location = New System.Drawing.Point(0, 24)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(240, 216)
        Me.ListView1.TabIndex = 7
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'Quantity
        '
        Me.Quantity.Text = "#"
        Me.Quantity.Width = 25
        '
        'Item
        '
        Me.Item.Text = "Item"
        Me.Item.Width = 140
        '
        'Price
        '
        Me.Price.Text = "Price"
        Me.Price.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.Price.Width = 50
        '
        'upc
        '
        Me.upc.Text = ""
        Me.upc.Width = 0
        '
        'TaxRate
        '
        Me.TaxRate.Text = ""
        Me.TaxRate.Width = 0
        '
        'lblTotal
        '
        Me.lblTotal.Location = New System.Drawing.Point(96, 272)
        Me.lblTotal.Name = "lblTotal"
        Me.lblTotal.Size = New System.Drawing.Size(56, 24)
        Me.lblTotal.Text = "Total"
        '
        'lblTotalPrice
        '
        Me.lblTotalPrice.Location = New System.Drawing.Point(168, 272)
        Me.lblTotalPrice.Name = "lblTotalPrice"
        Me.lblTotalPrice.Size = New System.Drawing.Size(48, 20)
        Me.lblTotalPrice.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Crimson
        Me.Panel1.Controls.Add(Me.lblRemoveMode)
        Me.Panel1.Location = New System.Drawing.Point(0, 240)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(240, 55)
        Me.Panel1.Visible = False
        '
        'lblRemoveMode
        '
        Me.lblRemoveMode.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular)
        Me.lblRemoveMode.ForeColor = System.Drawing.Color.White
        Me.lblRemoveMode.Location = New System.Drawing.Point(0, 0)
        Me.lblRemoveMode.Name = "lblRemoveMode"
        Me.lblRemoveMode.Size = New System.Drawing.Size(240, 56)
        Me.lblRemoveMode.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblTax
        '
        Me.lblTax.Location = New System.Drawing.Point(96, 256)
        Me.lblTax.Name = "lblTax"
        Me.lblTax.Size = New System.Drawing.Size(56, 16)
        Me.lblTax.Text = "Tax"
        '
        'lblTotalTax
        '
        Me.lblTotalTax.Location = New System.Drawing.Point(168, 256)
        Me.lblTotalTax.Name = "lblTotalTax"
        Me.lblTotalTax.Size = New System.Drawing.Size(48, 16)
        Me.lblTotalTax.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblSubTotal
        '
        Me.lblSubTotal.Location = New System.Drawing.Point(96, 240)
        Me.lblSubTotal.Name = "lblSubTotal"
        Me.lblSubTotal.Size = New System.Drawing.Size(56, 16)
        Me.lblSubTotal.Text = "Subtotal"
        '
        'lblSubTotalValue
        '
        Me.lblSubTotalValue.Location = New System.Drawing.Point(168, 240)
        Me.lblSubTotalValue.Name = "lblSubTotalValue"
        Me.lblSubTotalValue.Size = New System.Drawing.Size(48, 16)
        Me.lblSubTotalValue.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.Location = New System.Drawing.Point(8, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 20)
        Me.Label1.Text = "Beg. Bal"
        '
        'lblBegBal
        '
        Me.lblBegBal.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblBegBal.Location = New System.Drawing.Point(56, 0)
        Me.lblBegBal.Name = "lblBegBal"
        Me.lblBegBal.Size = New System.Drawing.Size(64, 20)
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.Label2.Location = New System.Drawing.Point(120, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(48, 20)
        Me.Label2.Text = "End Bal"
        '
        'lblEndBal
        '
        Me.lblEndBal.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblEndBal.Location = New System.Drawing.Point(168, 0)
        Me.lblEndBal.Name = "lblEndBal"
        Me.lblEndBal.Size = New System.Drawing.Size(64, 20)
        '
        'lblTotalQty
        '
        Me.lblTotalQty.Location = New System.Drawing.Point(8, 240)
        Me.lblTotalQty.Name = "lblTotalQty"
        Me.lblTotalQty.Size = New System.Drawing.Size(32, 16)
        '
        'timRelocate
        '
        Me.timRelocate.Enabled = True
        '
        'frmOrder
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(238, 295)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblEndBal)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblBegBal)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblTotalPrice)
        Me.Controls.Add(Me.lblTotal)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.lblTax)
        Me.Controls.Add(Me.lblTotalTax)
        Me.Controls.Add(Me.lblSubTotalValue)
        Me.Controls.Add(Me.lblSubTotal)
        Me.Controls.Add(Me.lblTotalQty)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOrder"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
