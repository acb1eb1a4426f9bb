' Stand-in for DevExpress XtraEditors' XtraForm, which no package served here holds: a plain Form.
Namespace DevExpress.XtraEditors
    Public Class XtraForm
        Inherits System.Windows.Forms.Form
    End Class
End Namespace
