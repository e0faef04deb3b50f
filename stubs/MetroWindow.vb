' Stand-in for MahApps.Metro's MetroWindow, because the package registry here does not serve
' MahApps.Metro. It is a plain Window; the XAML namespace maps to it so that MainWindow.xaml's root
' element resolves.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")>

Namespace MahApps.Metro.Controls
    Public Class MetroWindow
        Inherits System.Windows.Window
    End Class
End Namespace
