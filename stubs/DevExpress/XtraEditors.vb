' Stands in for DevExpress.XtraEditors.XtraMessageBox: the plain Windows Forms message box.
Imports System.Windows.Forms

Namespace DevExpress.XtraEditors

    Public NotInheritable Class XtraMessageBox
        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(text, caption, buttons, icon)
        End Function
    End Class

End Namespace
