Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports Xunit

''' <summary>
''' Reads the built App.exe for its resources and constants; no type that needs WPF is touched.
''' </summary>
Public Class AppTests
    Private Shared ReadOnly App As Assembly = Assembly.LoadFrom(Path.Combine(AppContext.BaseDirectory, "App.exe"))

    <Fact>
    Public Sub LightBlackIsAnAccentDictionary()
        ' Black is a Friend Const in a module, so it is found as a non-public static field, and
        ' GetRawConstantValue reads its text without running any code in App.exe.
        Dim field = App.GetType("AppHost.ThemeColors").GetField("Black", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim root = XElement.Parse(CStr(field.GetRawConstantValue()))
        Assert.Equal(XName.Get("ResourceDictionary", "http://schemas.microsoft.com/winfx/2006/xaml/presentation"), root.Name)
        ' Each child's x:Key is read; a child without one yields Nothing rather than failing.
        Dim keys = root.Elements().Select(Function(e) CStr(e.Attribute(XName.Get("Key", "http://schemas.microsoft.com/winfx/2006/xaml")))).ToList()
        ' ChangeAccent finds the previous accent dictionary by this key, so without it repeated
        ' switches would stack.
        Assert.Contains("CustomAccentId", keys)
        Assert.Contains("MahApps.Brushes.Accent", keys)
    End Sub

    <Fact>
    Public Sub StartFindsTheWindowAndItsTheme()
        ' StartupUri "MainWindow.xaml" and the window's merged "themes/generic.xaml" resolve to these.
        Dim names As New List(Of String)
        ' Compiled XAML is stored as lowercased .baml entries inside the App.g.resources manifest
        ' resource.
        Using reader As New ResourceReader(App.GetManifestResourceStream("App.g.resources"))
            Dim entries = reader.GetEnumerator()
            While entries.MoveNext()
                names.Add(CStr(entries.Key))
            End While
        End Using
        Assert.Contains("mainwindow.baml", names)
        Assert.Contains("themes/generic.baml", names)
    End Sub
End Class
