' Stand-in for the Xceed Extended WPF Toolkit (not served here): only what the project uses.

Namespace Xceed.Wpf.Toolkit

    Public Class Licenser
        ' Only keeps the key; no check is made.
        Public Shared Property LicenseKey As String
    End Class

End Namespace
