' Stand-in for the Xceed WPF toolkit's Licenser (Extended.Wpf.Toolkit is not served here).
' It holds the key that the program sets; nothing checks it.
Namespace Global.Xceed.Wpf.Toolkit
    Public NotInheritable Class Licenser
        Public Shared Property LicenseKey As String
    End Class
End Namespace
