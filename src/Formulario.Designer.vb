<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Formulario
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Formulario))
        Me.lblBaseDeDatos = New System.Windows.Forms.Label()
        Me.txtCarpetaBBDD = New System.Windows.Forms.TextBox()
        Me.btnCarpetaExaminar = New System.Windows.Forms.Button()
        Me.dlgCarpetaBBDD = New System.Windows.Forms.FolderBrowserDialog()
        Me.lblArchivoXML = New System.Windows.Forms.Label()
        Me.txtArchivoXML = New System.Windows.Forms.TextBox()
        Me.btnArchivoExaminar = New System.Windows.Forms.Button()
        Me.dlgArchivoXML = New System.Windows.Forms.OpenFileDialog()
        Me.btnSalir = New System.Windows.Forms.Button()
        Me.btnCargaXML = New System.Windows.Forms.Button()
        Me.btnCargaDB = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.stsStrip = New System.Windows.Forms.StatusStrip()
        Me.stsStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lstIP = New System.Windows.Forms.ListBox()
        Me.lblServerIP = New System.Windows.Forms.Label()
        Me.bkgCargaXML = New System.ComponentModel.BackgroundWorker()
        Me.bkgCargaDB = New System.ComponentModel.BackgroundWorker()
        Me.bkgUpdate = New System.ComponentModel.BackgroundWorker()
        Me.prgProgreso = New System.Windows.Forms.ProgressBar()
        Me.btnCancelar = New System.Windows.Forms.Button()
        Me.cmbCuantos = New System.Windows.Forms.ComboBox()
        Me.lblCuantos = New System.Windows.Forms.Label()
        Me.stsStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblBaseDeDatos
        '
        resources.ApplyResources(Me.lblBaseDeDatos, "lblBaseDeDatos")
        Me.lblBaseDeDatos.Name = "lblBaseDeDatos"
        '
        'txtCarpetaBBDD
        '
        Me.txtCarpetaBBDD.BackColor = System.Drawing.SystemColors.Window
        resources.ApplyResources(Me.txtCarpetaBBDD, "txtCarpetaBBDD")
        Me.txtCarpetaBBDD.Name = "txtCarpetaBBDD"
        Me.txtCarpetaBBDD.ReadOnly = True
        Me.txtCarpetaBBDD.TabStop = False
        '
        'btnCarpetaExaminar
        '
        Me.btnCarpetaExaminar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.btnCarpetaExaminar, "btnCarpetaExaminar")
        Me.btnCarpetaExaminar.Name = "btnCarpetaExaminar"
        Me.btnCarpetaExaminar.UseVisualStyleBackColor = True
        '
        'lblArchivoXML
        '
        resources.ApplyResources(Me.lblArchivoXML, "lblArchivoXML")
        Me.lblArchivoXML.Name = "lblArchivoXML"
        '
        'txtArchivoXML
        '
        Me.txtArchivoXML.BackColor = System.Drawing.SystemColors.Window
        resources.ApplyResources(Me.txtArchivoXML, "txtArchivoXML")
        Me.txtArchivoXML.Name = "txtArchivoXML"
        Me.txtArchivoXML.ReadOnly = True
        Me.txtArchivoXML.TabStop = False
        '
        'btnArchivoExaminar
        '
        Me.btnArchivoExaminar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.btnArchivoExaminar, "btnArchivoExaminar")
        Me.btnArchivoExaminar.Name = "btnArchivoExaminar"
        Me.btnArchivoExaminar.UseVisualStyleBackColor = True
        '
        'dlgArchivoXML
        '
        Me.dlgArchivoXML.DefaultExt = "xml"
        Me.dlgArchivoXML.FileName = "Collection.xml"
        resources.ApplyResources(Me.dlgArchivoXML, "dlgArchivoXML")
        '
        'btnSalir
        '
        Me.btnSalir.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.btnSalir, "btnSalir")
        Me.btnSalir.Name = "btnSalir"
        Me.btnSalir.UseVisualStyleBackColor = True
        '
        'btnCargaXML
        '
        resources.ApplyResources(Me.btnCargaXML, "btnCargaXML")
        Me.btnCargaXML.Name = "btnCargaXML"
        Me.btnCargaXML.UseVisualStyleBackColor = True
        '
        'btnCargaDB
        '
        resources.ApplyResources(Me.btnCargaDB, "btnCargaDB")
        Me.btnCargaDB.Name = "btnCargaDB"
        Me.btnCargaDB.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        resources.ApplyResources(Me.btnUpdate, "btnUpdate")
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'stsStrip
        '
        Me.stsStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.stsStatus})
        resources.ApplyResources(Me.stsStrip, "stsStrip")
        Me.stsStrip.Name = "stsStrip"
        Me.stsStrip.SizingGrip = False
        '
        'stsStatus
        '
        Me.stsStatus.Margin = New System.Windows.Forms.Padding(10, 3, 0, 2)
        Me.stsStatus.Name = "stsStatus"
        resources.ApplyResources(Me.stsStatus, "stsStatus")
        Me.stsStatus.Spring = True
        '
        'lstIP
        '
        Me.lstIP.FormattingEnabled = True
        resources.ApplyResources(Me.lstIP, "lstIP")
        Me.lstIP.Name = "lstIP"
        Me.lstIP.SelectionMode = System.Windows.Forms.SelectionMode.None
        Me.lstIP.TabStop = False
        '
        'lblServerIP
        '
        resources.ApplyResources(Me.lblServerIP, "lblServerIP")
        Me.lblServerIP.Name = "lblServerIP"
        '
        'bkgCargaXML
        '
        Me.bkgCargaXML.WorkerReportsProgress = True
        '
        'bkgCargaDB
        '
        Me.bkgCargaDB.WorkerReportsProgress = True
        '
        'bkgUpdate
        '
        Me.bkgUpdate.WorkerReportsProgress = True
        Me.bkgUpdate.WorkerSupportsCancellation = True
        '
        'prgProgreso
        '
        resources.ApplyResources(Me.prgProgreso, "prgProgreso")
        Me.prgProgreso.Name = "prgProgreso"
        Me.prgProgreso.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        '
        'btnCancelar
        '
        resources.ApplyResources(Me.btnCancelar, "btnCancelar")
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.UseVisualStyleBackColor = True
        '
        'cmbCuantos
        '
        Me.cmbCuantos.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCuantos.FormattingEnabled = True
        resources.ApplyResources(Me.cmbCuantos, "cmbCuantos")
        Me.cmbCuantos.Name = "cmbCuantos"
        '
        'lblCuantos
        '
        resources.ApplyResources(Me.lblCuantos, "lblCuantos")
        Me.lblCuantos.Name = "lblCuantos"
        '
        'Formulario
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnSalir
        Me.Controls.Add(Me.lblCuantos)
        Me.Controls.Add(Me.cmbCuantos)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.prgProgreso)
        Me.Controls.Add(Me.lblServerIP)
        Me.Controls.Add(Me.lstIP)
        Me.Controls.Add(Me.stsStrip)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.btnCargaDB)
        Me.Controls.Add(Me.btnCargaXML)
        Me.Controls.Add(Me.btnSalir)
        Me.Controls.Add(Me.lblArchivoXML)
        Me.Controls.Add(Me.txtArchivoXML)
        Me.Controls.Add(Me.btnArchivoExaminar)
        Me.Controls.Add(Me.lblBaseDeDatos)
        Me.Controls.Add(Me.txtCarpetaBBDD)
        Me.Controls.Add(Me.btnCarpetaExaminar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.Name = "Formulario"
        Me.stsStrip.ResumeLayout(False)
        Me.stsStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblBaseDeDatos As System.Windows.Forms.Label
    Friend WithEvents txtCarpetaBBDD As System.Windows.Forms.TextBox
    Friend WithEvents btnCarpetaExaminar As System.Windows.Forms.Button
    Friend WithEvents dlgCarpetaBBDD As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents lblArchivoXML As System.Windows.Forms.Label
    Friend WithEvents txtArchivoXML As System.Windows.Forms.TextBox
    Friend WithEvents btnArchivoExaminar As System.Windows.Forms.Button
    Friend WithEvents dlgArchivoXML As System.Windows.Forms.OpenFileDialog
    Friend WithEvents btnSalir As System.Windows.Forms.Button
    Friend WithEvents btnCargaXML As System.Windows.Forms.Button
    Friend WithEvents btnCargaDB As System.Windows.Forms.Button
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents stsStrip As System.Windows.Forms.StatusStrip
    Friend WithEvents stsStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lstIP As System.Windows.Forms.ListBox
    Friend WithEvents lblServerIP As System.Windows.Forms.Label
    Friend WithEvents bkgCargaXML As System.ComponentModel.BackgroundWorker
    Friend WithEvents bkgCargaDB As System.ComponentModel.BackgroundWorker
    Friend WithEvents bkgUpdate As System.ComponentModel.BackgroundWorker
    Friend WithEvents prgProgreso As System.Windows.Forms.ProgressBar
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
    Friend WithEvents cmbCuantos As System.Windows.Forms.ComboBox
    Friend WithEvents lblCuantos As System.Windows.Forms.Label

End Class
