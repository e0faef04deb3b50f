' Stand-in for ControlzEx.Theming, because the package registry here does not serve ControlzEx.
' A theme is named "Base.Colour": Base is Light or Dark, Colour a colour that ColorConverter knows.
' Its dictionary keys the accent from the colour and the background and foreground from the base.
Imports System.Windows
Imports System.Windows.Media

Namespace ControlzEx.Theming
    Public Class Theme
        Public ReadOnly Property Name As String
        Public ReadOnly Property Resources As New ResourceDictionary()

        Friend Sub New(name As String, baseColorScheme As String, accentColor As Color)
            Me.Name = name
            Dim isDark = baseColorScheme = "Dark"
            Resources("MahApps.Colors.Accent") = accentColor
            Resources("MahApps.Brushes.Accent") = New SolidColorBrush(accentColor)
            Resources("MahApps.Brushes.ThemeBackground") = If(isDark, Brushes.Black, Brushes.White)
            Resources("MahApps.Brushes.ThemeForeground") = If(isDark, Brushes.White, Brushes.Black)
        End Sub
    End Class

    Public Class ThemeManager
        Public Shared ReadOnly Property Current As New ThemeManager()

        ' The theme whose dictionary was last merged into the application, so that it can be taken out.
        Private _appliedTheme As Theme

        ''' <summary>Returns Nothing when the name is not "Light." or "Dark." and a known colour.</summary>
        Public Function GetTheme(name As String, highContrast As Boolean) As Theme
            Dim parts = name.Split("."c)
            If parts.Length <> 2 OrElse (parts(0) <> "Light" AndAlso parts(0) <> "Dark") Then
                Return Nothing
            End If
            Try
                Return New Theme(name, parts(0), CType(ColorConverter.ConvertFromString(parts(1)), Color))
            Catch ex As FormatException
                Return Nothing
            End Try
        End Function

        Public Function ChangeTheme(app As Application, themeName As String, highContrast As Boolean) As Theme
            Dim theme = GetTheme(themeName, highContrast)
            If theme Is Nothing Then
                Return Nothing
            End If
            Return ChangeTheme(app, theme)
        End Function

        Public Function ChangeTheme(app As Application, theme As Theme) As Theme
            If _appliedTheme IsNot Nothing Then
                app.Resources.MergedDictionaries.Remove(_appliedTheme.Resources)
            End If
            app.Resources.MergedDictionaries.Add(theme.Resources)
            _appliedTheme = theme
            Return theme
        End Function
    End Class

    Public Class RuntimeThemeGenerator
        Public Shared ReadOnly Property Current As New RuntimeThemeGenerator()

        Public Function GenerateRuntimeTheme(baseColorScheme As String, accentColor As Color) As Theme
            Return New Theme($"{baseColorScheme}.{accentColor}", baseColorScheme, accentColor)
        End Function
    End Class
End Namespace
