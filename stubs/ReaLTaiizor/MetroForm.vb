' Plain stand-in for the ReaLTaiizor UI library, which no registry here serves: MetroForm is a plain
' Form, as Form1 uses nothing beyond Form.
Namespace ReaLTaiizor.Forms
    Public Class MetroForm
        Inherits System.Windows.Forms.Form
    End Class
End Namespace
