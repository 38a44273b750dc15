<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.DGVClients = New System.Windows.Forms.DataGridView()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxbSKUSvr = New System.Windows.Forms.TextBox()
        Me.BtnCreaCsv = New System.Windows.Forms.Button()
        Me.BtnHaLeer = New System.Windows.Forms.Button()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.BGWClients = New System.ComponentModel.BackgroundWorker()
        Me.BtnGCLeer = New System.Windows.Forms.Button()
        Me.BtnRwLeer = New System.Windows.Forms.Button()
        Me.BGWGiftCards = New System.ComponentModel.BackgroundWorker()
        Me.BGWRewards = New System.ComponentModel.BackgroundWorker()
        Me.BtnCreaCsvAll = New System.Windows.Forms.Button()
        Me.ChkCol = New System.Windows.Forms.CheckBox()
        CType(Me.DGVClients, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DGVClients
        '
        Me.DGVClients.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGVClients.Location = New System.Drawing.Point(12, 60)
        Me.DGVClients.Name = "DGVClients"
        Me.DGVClients.Size = New System.Drawing.Size(776, 297)
        Me.DGVClients.TabIndex = 7
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 19)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(85, 13)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Servidor SKU:"
        '
        'TxbSKUSvr
        '
        Me.TxbSKUSvr.Location = New System.Drawing.Point(103, 16)
        Me.TxbSKUSvr.Name = "TxbSKUSvr"
        Me.TxbSKUSvr.Size = New System.Drawing.Size(193, 20)
        Me.TxbSKUSvr.TabIndex = 8
        '
        'BtnCreaCsv
        '
        Me.BtnCreaCsv.Location = New System.Drawing.Point(691, 3)
        Me.BtnCreaCsv.Name = "BtnCreaCsv"
        Me.BtnCreaCsv.Size = New System.Drawing.Size(75, 23)
        Me.BtnCreaCsv.TabIndex = 51
        Me.BtnCreaCsv.Text = "Crear Csv"
        Me.BtnCreaCsv.UseVisualStyleBackColor = True
        '
        'BtnHaLeer
        '
        Me.BtnHaLeer.Location = New System.Drawing.Point(302, 4)
        Me.BtnHaLeer.Name = "BtnHaLeer"
        Me.BtnHaLeer.Size = New System.Drawing.Size(75, 34)
        Me.BtnHaLeer.TabIndex = 50
        Me.BtnHaLeer.Text = "Leer Datos Clientes"
        Me.BtnHaLeer.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 364)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(776, 12)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 52
        '
        'BGWClients
        '
        Me.BGWClients.WorkerReportsProgress = True
        Me.BGWClients.WorkerSupportsCancellation = True
        '
        'BtnGCLeer
        '
        Me.BtnGCLeer.Location = New System.Drawing.Point(383, 4)
        Me.BtnGCLeer.Name = "BtnGCLeer"
        Me.BtnGCLeer.Size = New System.Drawing.Size(75, 34)
        Me.BtnGCLeer.TabIndex = 53
        Me.BtnGCLeer.Text = "Leer Datos Giftcards"
        Me.BtnGCLeer.UseVisualStyleBackColor = True
        '
        'BtnRwLeer
        '
        Me.BtnRwLeer.Location = New System.Drawing.Point(464, 4)
        Me.BtnRwLeer.Name = "BtnRwLeer"
        Me.BtnRwLeer.Size = New System.Drawing.Size(75, 34)
        Me.BtnRwLeer.TabIndex = 54
        Me.BtnRwLeer.Text = "Leer Datos Rewards"
        Me.BtnRwLeer.UseVisualStyleBackColor = True
        '
        'BGWGiftCards
        '
        Me.BGWGiftCards.WorkerReportsProgress = True
        Me.BGWGiftCards.WorkerSupportsCancellation = True
        '
        'BGWRewards
        '
        Me.BGWRewards.WorkerReportsProgress = True
        Me.BGWRewards.WorkerSupportsCancellation = True
        '
        'BtnCreaCsvAll
        '
        Me.BtnCreaCsvAll.Location = New System.Drawing.Point(563, 3)
        Me.BtnCreaCsvAll.Name = "BtnCreaCsvAll"
        Me.BtnCreaCsvAll.Size = New System.Drawing.Size(75, 34)
        Me.BtnCreaCsvAll.TabIndex = 55
        Me.BtnCreaCsvAll.Text = "Todo a CSV"
        Me.BtnCreaCsvAll.UseVisualStyleBackColor = True
        '
        'ChkCol
        '
        Me.ChkCol.AutoSize = True
        Me.ChkCol.Location = New System.Drawing.Point(693, 28)
        Me.ChkCol.Name = "ChkCol"
        Me.ChkCol.Size = New System.Drawing.Size(92, 30)
        Me.ChkCol.TabIndex = 56
        Me.ChkCol.Text = "Encabezados" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "en columnas"
        Me.ChkCol.UseVisualStyleBackColor = True
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 381)
        Me.Controls.Add(Me.ChkCol)
        Me.Controls.Add(Me.BtnCreaCsvAll)
        Me.Controls.Add(Me.BtnRwLeer)
        Me.Controls.Add(Me.BtnGCLeer)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.BtnCreaCsv)
        Me.Controls.Add(Me.BtnHaLeer)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TxbSKUSvr)
        Me.Controls.Add(Me.DGVClients)
        Me.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Exportar Clientes SKUDb"
        CType(Me.DGVClients, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DGVClients As System.Windows.Forms.DataGridView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TxbSKUSvr As System.Windows.Forms.TextBox
    Friend WithEvents BtnCreaCsv As System.Windows.Forms.Button
    Friend WithEvents BtnHaLeer As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents BGWClients As System.ComponentModel.BackgroundWorker
    Friend WithEvents BtnGCLeer As System.Windows.Forms.Button
    Friend WithEvents BtnRwLeer As System.Windows.Forms.Button
    Friend WithEvents BGWGiftCards As System.ComponentModel.BackgroundWorker
    Friend WithEvents BGWRewards As System.ComponentModel.BackgroundWorker
    Friend WithEvents BtnCreaCsvAll As Button
    Friend WithEvents ChkCol As CheckBox
End Class
