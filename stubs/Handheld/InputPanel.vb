' Stand-in for the handheld's soft input panel (a device): it only remembers whether the forms
' have enabled it.
Namespace Microsoft.WindowsCE.Forms
    Public Class InputPanel
        Public Property Enabled As Boolean
    End Class
End Namespace
