Namespace FenleTo
''' <summary>
''' XAML-backed main window; Application.xaml's StartupUri constructs it at startup.
''' </summary>
Partial Class MainWindow

End Class
End Namespace
