<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RunQuery
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents SprDbList As FarPoint.Win.Spread.FpSpread
    Friend WithEvents SprDbList_Sheet1 As FarPoint.Win.Spread.SheetView

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SprDbList = New FarPoint.Win.Spread.FpSpread
        Me.SprDbList_Sheet1 = New FarPoint.Win.Spread.SheetView
        CType(Me.SprDbList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SprDbList_Sheet1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SprDbList
        '
        Me.SprDbList.AccessibleDescription = ""
        Me.SprDbList.ColumnSplitBoxPolicy = FarPoint.Win.Spread.SplitBoxPolicy.Never
        Me.SprDbList.HorizontalScrollBarPolicy = FarPoint.Win.Spread.ScrollBarPolicy.Never
        Me.SprDbList.Location = New System.Drawing.Point(12, 12)
        Me.SprDbList.Name = "SprDbList"
        Me.SprDbList.Sheets.AddRange(New FarPoint.Win.Spread.SheetView() {Me.SprDbList_Sheet1})
        Me.SprDbList.Size = New System.Drawing.Size(163, 90)
        Me.SprDbList.TabIndex = 0
        Me.SprDbList.VerticalScrollBarPolicy = FarPoint.Win.Spread.ScrollBarPolicy.Never
        '
        'SprDbList_Sheet1
        '
        Me.SprDbList_Sheet1.Reset()
        Me.SprDbList_Sheet1.SheetName = "Sheet1"
        Me.SprDbList_Sheet1.ReferenceStyle = FarPoint.Win.Spread.Model.ReferenceStyle.R1C1
        Me.SprDbList_Sheet1.ColumnCount = 2
        Me.SprDbList_Sheet1.RowCount = 0
        Me.SprDbList_Sheet1.ActiveColumnIndex = -1
        Me.SprDbList_Sheet1.ActiveRowIndex = -1
        Me.SprDbList_Sheet1.RowHeader.Columns.Default.Resizable = False
        Me.SprDbList_Sheet1.ReferenceStyle = FarPoint.Win.Spread.Model.ReferenceStyle.A1
        '
        'RunQuery
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(180, 106)
        Me.Controls.Add(Me.SprDbList)
        Me.Name = "RunQuery"
        Me.Text = "RunQuery"
        CType(Me.SprDbList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SprDbList_Sheet1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
