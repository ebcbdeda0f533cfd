<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.sltList = New System.Windows.Forms.Button()
        Me.sltPortfolio = New System.Windows.Forms.Button()
        Me.sltOrder = New System.Windows.Forms.Button()
        Me.sltMarket = New System.Windows.Forms.Button()
        Me.SymbolsBox = New System.Windows.Forms.TextBox()
        Me.AccountsLabel = New System.Windows.Forms.Label()
        Me.AccountsBox = New System.Windows.Forms.TextBox()
        Me.BalancesLabel = New System.Windows.Forms.Label()
        Me.BalancesBox = New System.Windows.Forms.TextBox()
        Me.PositionsLabel = New System.Windows.Forms.Label()
        Me.PositionsBox = New System.Windows.Forms.TextBox()
        Me.OrdersLabel = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.QuotesLabel = New System.Windows.Forms.Label()
        Me.QuotesBox = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'sltList
        '
        Me.sltList.Location = New System.Drawing.Point(12, 12)
        Me.sltList.Name = "sltList"
        Me.sltList.Size = New System.Drawing.Size(110, 25)
        Me.sltList.TabIndex = 0
        Me.sltList.Text = "Accounts"
        Me.sltList.UseVisualStyleBackColor = True
        '
        'sltPortfolio
        '
        Me.sltPortfolio.Location = New System.Drawing.Point(128, 12)
        Me.sltPortfolio.Name = "sltPortfolio"
        Me.sltPortfolio.Size = New System.Drawing.Size(110, 25)
        Me.sltPortfolio.TabIndex = 1
        Me.sltPortfolio.Text = "Portfolio"
        Me.sltPortfolio.UseVisualStyleBackColor = True
        '
        'sltOrder
        '
        Me.sltOrder.Location = New System.Drawing.Point(244, 12)
        Me.sltOrder.Name = "sltOrder"
        Me.sltOrder.Size = New System.Drawing.Size(110, 25)
        Me.sltOrder.TabIndex = 2
        Me.sltOrder.Text = "Orders"
        Me.sltOrder.UseVisualStyleBackColor = True
        '
        'sltMarket
        '
        Me.sltMarket.Location = New System.Drawing.Point(360, 12)
        Me.sltMarket.Name = "sltMarket"
        Me.sltMarket.Size = New System.Drawing.Size(110, 25)
        Me.sltMarket.TabIndex = 3
        Me.sltMarket.Text = "Quotes"
        Me.sltMarket.UseVisualStyleBackColor = True
        '
        'SymbolsBox
        '
        Me.SymbolsBox.Location = New System.Drawing.Point(476, 14)
        Me.SymbolsBox.Name = "SymbolsBox"
        Me.SymbolsBox.Size = New System.Drawing.Size(296, 20)
        Me.SymbolsBox.TabIndex = 4
        '
        'AccountsLabel
        '
        Me.AccountsLabel.AutoSize = True
        Me.AccountsLabel.Location = New System.Drawing.Point(12, 46)
        Me.AccountsLabel.Name = "AccountsLabel"
        Me.AccountsLabel.Text = "Accounts"
        '
        'AccountsBox
        '
        Me.AccountsBox.Location = New System.Drawing.Point(12, 62)
        Me.AccountsBox.Multiline = True
        Me.AccountsBox.Name = "AccountsBox"
        Me.AccountsBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.AccountsBox.Size = New System.Drawing.Size(760, 60)
        Me.AccountsBox.TabIndex = 5
        '
        'BalancesLabel
        '
        Me.BalancesLabel.AutoSize = True
        Me.BalancesLabel.Location = New System.Drawing.Point(12, 128)
        Me.BalancesLabel.Name = "BalancesLabel"
        Me.BalancesLabel.Text = "Balances"
        '
        'BalancesBox
        '
        Me.BalancesBox.Location = New System.Drawing.Point(12, 144)
        Me.BalancesBox.Multiline = True
        Me.BalancesBox.Name = "BalancesBox"
        Me.BalancesBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.BalancesBox.Size = New System.Drawing.Size(760, 60)
        Me.BalancesBox.TabIndex = 6
        '
        'PositionsLabel
        '
        Me.PositionsLabel.AutoSize = True
        Me.PositionsLabel.Location = New System.Drawing.Point(12, 210)
        Me.PositionsLabel.Name = "PositionsLabel"
        Me.PositionsLabel.Text = "Positions"
        '
        'PositionsBox
        '
        Me.PositionsBox.Location = New System.Drawing.Point(12, 226)
        Me.PositionsBox.Multiline = True
        Me.PositionsBox.Name = "PositionsBox"
        Me.PositionsBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.PositionsBox.Size = New System.Drawing.Size(760, 60)
        Me.PositionsBox.TabIndex = 7
        '
        'OrdersLabel
        '
        Me.OrdersLabel.AutoSize = True
        Me.OrdersLabel.Location = New System.Drawing.Point(12, 292)
        Me.OrdersLabel.Name = "OrdersLabel"
        Me.OrdersLabel.Text = "Orders"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(12, 308)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(760, 60)
        Me.TextBox1.TabIndex = 8
        '
        'QuotesLabel
        '
        Me.QuotesLabel.AutoSize = True
        Me.QuotesLabel.Location = New System.Drawing.Point(12, 374)
        Me.QuotesLabel.Name = "QuotesLabel"
        Me.QuotesLabel.Text = "Quotes"
        '
        'QuotesBox
        '
        Me.QuotesBox.Location = New System.Drawing.Point(12, 390)
        Me.QuotesBox.Multiline = True
        Me.QuotesBox.Name = "QuotesBox"
        Me.QuotesBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.QuotesBox.Size = New System.Drawing.Size(760, 60)
        Me.QuotesBox.TabIndex = 9
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 462)
        Me.Controls.Add(Me.sltList)
        Me.Controls.Add(Me.sltPortfolio)
        Me.Controls.Add(Me.sltOrder)
        Me.Controls.Add(Me.sltMarket)
        Me.Controls.Add(Me.SymbolsBox)
        Me.Controls.Add(Me.AccountsLabel)
        Me.Controls.Add(Me.AccountsBox)
        Me.Controls.Add(Me.BalancesLabel)
        Me.Controls.Add(Me.BalancesBox)
        Me.Controls.Add(Me.PositionsLabel)
        Me.Controls.Add(Me.PositionsBox)
        Me.Controls.Add(Me.OrdersLabel)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.QuotesLabel)
        Me.Controls.Add(Me.QuotesBox)
        Me.Name = "MainForm"
        Me.Text = "Back end"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents sltList As System.Windows.Forms.Button
    Friend WithEvents sltPortfolio As System.Windows.Forms.Button
    Friend WithEvents sltOrder As System.Windows.Forms.Button
    Friend WithEvents sltMarket As System.Windows.Forms.Button
    Friend WithEvents SymbolsBox As System.Windows.Forms.TextBox
    Friend WithEvents AccountsLabel As System.Windows.Forms.Label
    Friend WithEvents AccountsBox As System.Windows.Forms.TextBox
    Friend WithEvents BalancesLabel As System.Windows.Forms.Label
    Friend WithEvents BalancesBox As System.Windows.Forms.TextBox
    Friend WithEvents PositionsLabel As System.Windows.Forms.Label
    Friend WithEvents PositionsBox As System.Windows.Forms.TextBox
    Friend WithEvents OrdersLabel As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents QuotesLabel As System.Windows.Forms.Label
    Friend WithEvents QuotesBox As System.Windows.Forms.TextBox

End Class
