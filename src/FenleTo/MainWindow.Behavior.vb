' Drives a full-screen clock window. A one-second DispatcherTimer rewrites a text block with the
' Japanese era year, the date with its weekday and the time, and any mouse-up closes the window.
' At SourceInitialized, the window is placed on the work area of the monitor under the cursor and
' sized to that monitor in device-independent units. UpdateGridSize then splits the window into
' left and right halves, scales both calendars and fits the clock text to the left half. Four
' flags, set from LayoutUpdated handlers, gate that resize, and a combo box swaps ControlzEx
' themes and, for one choice, restyles the calendar day buttons.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Threading

Imports ControlzEx.Theming

Namespace FenleTo
Partial Public Class MainWindow
    Inherits MahApps.Metro.Controls.MetroWindow
    ''' <summary>
    ''' Upper bound on running processes with this process's name; the constructor closes the new
    ''' window when CheckCurrentProcess returns more than this, so a 33rd instance closes at start.
    ''' </summary>
    Private Const CON_PROCESS_MAX_LAUNCH As Integer = 32

    ''' <summary>
    ''' Laid out like the Win32 POINT so GetCursorPos can fill it and MonitorFromPoint can take it
    ''' by value.
    ''' </summary>
    Public Structure CursorPoint
        Public X As Integer
        Public Y As Integer
    End Structure

    ''' <summary>
    ''' Sequential layout matches the Win32 RECT, so GetMonitorInfo writes the monitor and work-area
    ''' edges, in device pixels, straight into it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure ScreenRect
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Matches MONITORINFO; Size must hold the marshalled size of the structure before
    ''' GetMonitorInfo is called, as Window_SourceInitialized does.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure MonitorInfo
        Public Size As UInteger
        Public Monitor As ScreenRect
        Public WorkArea As ScreenRect
        Public Flags As UInteger
    End Structure

    <DllImport("user32.dll")>
    Friend Shared Function GetCursorPos(ByRef lpPoint As CursorPoint) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)>
    Friend Shared Function MonitorFromPoint(ByVal pt As CursorPoint, ByVal dwFlags As UInteger) As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)>
    Friend Shared Function GetMonitorInfo(ByVal hMonitor As IntPtr, ByRef lpmi As MonitorInfo) As Boolean
    End Function

    ''' <summary>
    ''' Values for MonitorFromPoint's dwFlags; DefaultToNearest returns the closest monitor when the
    ''' point lies on none.
    ''' </summary>
    Friend Enum MonitorDefaultFlags As UInteger
        DefaultToNull = &H0
        DefaultToPrimary = &H1
        DefaultToNearest = &H2
    End Enum

    ''' <summary>
    ''' WithEvents lets _timer_Tick attach through its Handles clause.
    ''' </summary>
    Private WithEvents _timer As DispatcherTimer
    ''' <summary>
    ''' Target window size in device-independent units: the primary screen size at construction,
    ''' replaced by the cursor monitor's size in Window_SourceInitialized.
    ''' </summary>
    Dim _ScreenWidth As Double
    Dim _ScreenHeight As Double
    ''' <summary>
    ''' Each flag turns True when its element first raises LayoutUpdated; UpdateGridSize does
    ''' nothing until all four are True.
    ''' </summary>
    Dim _bIsUpdateRequiredGridLeft As Boolean
    Dim _bIsUpdateRequiredGridRight As Boolean
    Dim _bIsUpdateRequiredCalendarCurrent As Boolean
    Dim _bIsUpdateRequiredCalendarNext As Boolean

    Public Sub New()
        InitializeComponent()
        Try

            ' CheckCurrentProcess returns 0 when it fails, which passes this check.
            If CheckCurrentProcess() > CON_PROCESS_MAX_LAUNCH Then
                Me.Close()
                Exit Sub
            End If

            _bIsUpdateRequiredGridLeft = False
            _bIsUpdateRequiredGridRight = False
            _bIsUpdateRequiredCalendarCurrent = False
            _bIsUpdateRequiredCalendarNext = False

            _ScreenWidth = SystemParameters.PrimaryScreenWidth
            _ScreenHeight = SystemParameters.PrimaryScreenHeight

            ' Both calendars start from the same moment, the second one month on; AddMonths clamps
            ' the day, so January 31 gives a February date.
            Dim dtDateTime = DateTime.Now
            calCurrent.DisplayDate = dtDateTime
            calNext.DisplayDate = dtDateTime.AddMonths(1)

            ' The first Tick only comes after one interval, so UpdateDateTime is also called
            ' directly to fill the text at once.
            _timer = New DispatcherTimer()
            _timer.Interval = TimeSpan.FromSeconds(1)
            _timer.Start()
            UpdateDateTime()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs once the window handle exists, so PresentationSource and its device transform are
    ''' available for the pixel-to-unit conversion below.
    ''' </summary>
    Private Sub Window_SourceInitialized(sender As Object, e As EventArgs)

        Dim pt As CursorPoint
        Try

            ' If the cursor position can't be read, the origin is used, and DefaultToNearest still
            ' maps it to a monitor.
            If Not GetCursorPos(pt) Then
                pt = New CursorPoint() With {
                        .X = 0,
                        .Y = 0
                }
            End If

            Dim hMonitor As IntPtr = MonitorFromPoint(pt, MonitorDefaultFlags.DefaultToNearest)

            Dim info As New MonitorInfo()
            ' With a zero handle the primary-screen size from the constructor stays in place, and
            ' UpdateGridSize is still called.
            If hMonitor <> IntPtr.Zero Then
                info = New MonitorInfo() With {
                    .Size = CType(Marshal.SizeOf(GetType(MonitorInfo)), UInteger)
                }
                If GetMonitorInfo(hMonitor, info) Then
                    Dim monitorPixels As Point
                    ' The monitor's full bounds in device pixels, for example 1920 by 1080.
                    monitorPixels.X = info.Monitor.Right - info.Monitor.Left
                    monitorPixels.Y = info.Monitor.Bottom - info.Monitor.Top
                    ' Manual startup and Normal state let the assigned Left and Top take effect;
                    ' position comes from the work area, which leaves out the taskbar, while size
                    ' comes from the full monitor bounds.
                    Me.WindowStartupLocation = WindowStartupLocation.Manual
                    Me.WindowState = WindowState.Normal
                    Me.Left = info.WorkArea.Left
                    Me.Top = info.WorkArea.Top

                    Dim source As PresentationSource = PresentationSource.FromVisual(System.Windows.Application.Current.MainWindow)
                    Dim dpiX As Double
                    Dim dpiY As Double

                    ' M11 and M22 are the device scale factors, 1.0 at 96 DPI and 1.5 at 144 DPI.
                    dpiX = source.CompositionTarget.TransformToDevice.M11
                    dpiY = source.CompositionTarget.TransformToDevice.M22


                    ' Pixels become device-independent units, rounded by CInt; for example 1920 /
                    ' 1.5 = 1280 and 1080 / 1.5 = 720.
                    _ScreenWidth = CInt(monitorPixels.X / dpiX)
                    _ScreenHeight = CInt(monitorPixels.Y / dpiY)

                    Me.Width = _ScreenWidth
                    Me.Height = _ScreenHeight
                End If
            End If

            UpdateGridSize()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub txtDateTime_LayoutUpdated(sender As Object, e As EventArgs) Handles txtDateTime.LayoutUpdated
        Try
            ' A line height of 1.2 times the font size with BlockLineHeight keeps the three lines
            ' evenly spaced; running on every layout pass makes it follow each FontSize change
            ' from AdjustFontSizeForArea.
            txtDateTime.LineHeight = txtDateTime.FontSize * 1.2
            txtDateTime.LineStackingStrategy = LineStackingStrategy.BlockLineHeight
        Catch ex As Exception
        End Try
    End Sub

    Private Sub _timer_Tick(sender As Object, e As EventArgs) Handles _timer.Tick
        Try
            UpdateDateTime()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Any mouse button released anywhere on the window closes it.
    ''' </summary>
    Private Sub MainWindow_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseUp
        Try
            Me.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' This handler and the three below only record that their element has been laid out; the
    ''' resize itself happens in UpdateGridSize.
    ''' </summary>
    Private Sub GridLeft_LayoutUpdated(sender As Object, e As EventArgs) Handles GridLeft.LayoutUpdated
        Try
            _bIsUpdateRequiredGridLeft = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub GridRight_LayoutUpdated(sender As Object, e As EventArgs) Handles GridRight.LayoutUpdated
        Try
            _bIsUpdateRequiredGridRight = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub calCurrent_LayoutUpdated(sender As Object, e As EventArgs) Handles calCurrent.LayoutUpdated
        Try
            _bIsUpdateRequiredCalendarCurrent = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub calNext_LayoutUpdated(sender As Object, e As EventArgs) Handles calNext.LayoutUpdated
        Try
            _bIsUpdateRequiredCalendarNext = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmbThemeChange_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbThemeChange.SelectionChanged
        Try

            ' The event can fire while the XAML is still loading, before the calendar fields are
            ' assigned; this check skips that case.
            If calCurrent Is Nothing OrElse calNext Is Nothing Then
                Exit Sub
            End If

            ' The Tag of the selected item carries a theme name; two tags get custom handling, and
            ' any other is passed to ThemeManager as a theme name.
            Dim themeName As String = CType(cmbThemeChange.SelectedItem, ComboBoxItem).Tag.ToString()
            Select Case themeName
                Case "Dark.White"
                    ControlzEx.Theming.ThemeManager.Current.GetTheme("Dark.Red", False)
                    ' Builds a dark base with a white accent at runtime, then changeStyle
                    ' overrides the day-button colors on both calendars.
                    Dim generatedTheme As Theme = ControlzEx.Theming.RuntimeThemeGenerator.Current.GenerateRuntimeTheme(
                    "Dark",
                    Colors.White
                    )
                    ControlzEx.Theming.ThemeManager.Current.ChangeTheme(Application.Current, generatedTheme)

                    changeStyle(calCurrent)
                    changeStyle(calNext)
                Case "Light.Black"
                    ' Switches to the light base first, then ChangeAccent replaces the accent
                    ' resources with the XAML in AppHost.ThemeColors.Black, passed as UTF-8 bytes.
                    ControlzEx.Theming.ThemeManager.Current.ChangeTheme(Application.Current, "Light.Red", False)
                    ChangeAccent(System.Text.Encoding.UTF8.GetBytes(AppHost.ThemeColors.Black))

                    ' Clearing the local day-button style drops any triggers set by changeStyle,
                    ' so the calendars follow the theme again.
                    calCurrent.ClearValue(System.Windows.Controls.Calendar.CalendarDayButtonStyleProperty)
                    calNext.ClearValue(System.Windows.Controls.Calendar.CalendarDayButtonStyleProperty)
                Case Else
                    ControlzEx.Theming.ThemeManager.Current.ChangeTheme(Application.Current, themeName, False)
                    calCurrent.ClearValue(System.Windows.Controls.Calendar.CalendarDayButtonStyleProperty)
                    calNext.ClearValue(System.Windows.Controls.Calendar.CalendarDayButtonStyleProperty)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Derives a new day-button style from the one currently resolved for CalendarDayButton, so the
    ''' theme's template stays and only colors change. Later triggers win on the same property, so
    ''' for today's date the Black foreground from the IsToday trigger overrides the White one from
    ''' the IsInactive = False trigger.
    ''' </summary>
    Private Sub changeStyle(ByRef calDate As System.Windows.Controls.Calendar)
        Try

            ' TryCast gives Nothing when no style resolves, and the new style then has no base.
            Dim calOriginStyle = TryCast(calDate.TryFindResource(GetType(CalendarDayButton)), Style)

            Dim calNewStyle = New Style(GetType(CalendarDayButton), calOriginStyle)

            Dim triggerNormalDay = New Trigger() With {
                .Property = CalendarDayButton.IsInactiveProperty,
                .Value = False
            }
            triggerNormalDay.Setters.Add(New Setter(Control.ForegroundProperty, Brushes.White))
            calNewStyle.Triggers.Add(triggerNormalDay)

            ' 今日の日付のForeground値をBlackに設定
            Dim triggerToday = New Trigger() With {
                .Property = CalendarDayButton.IsTodayProperty,
                .Value = True
            }
            triggerToday.Setters.Add(New Setter(Control.ForegroundProperty, Brushes.Black))
            calNewStyle.Triggers.Add(triggerToday)

            ' 今日の日付のBackground値をGrayに設定
            Dim triggerTodayBack = New Trigger() With {
                .Property = CalendarDayButton.IsTodayProperty,
                .Value = True
            }
            triggerTodayBack.Setters.Add(New Setter(Control.BackgroundProperty, Brushes.Gray))
            calNewStyle.Triggers.Add(triggerTodayBack)

            calDate.CalendarDayButtonStyle = calNewStyle
        Catch ex As Exception
        End Try
    End Sub

    Private Sub UpdateDateTime()
        Try
            Dim dtDateTime = DateTime.Now
            ' Indexed by DayOfWeek, where Sunday is 0, so the array starts with Sunday.
            Dim dayOfWeeks As String() = New String() {"日", "月", "火", "水", "木", "金", "土"}

            Dim wareki As String
            ' The era year counts from 1 in the era's first Gregorian year and is written 元年
            ' instead of 1: 2024 - 2018 = 6 gives 令和6年, and 2019 gives 令和元年. Only the year is
            ' compared, so a whole transition year belongs to the newer era.
            If dtDateTime.Year >= 2019 Then
                Dim year As Integer = dtDateTime.Year - 2018
                If year = 1 Then
                    wareki = "令和元年"
                Else
                    wareki = $"令和{year}年"
                End If
            ElseIf dtDateTime.Year >= 1989 Then
                Dim year As Integer = dtDateTime.Year - 1988
                If year = 1 Then
                    wareki = "平成元年"
                Else
                    wareki = $"平成{year}年"
                End If
            ElseIf dtDateTime.Year >= 1926 Then
                Dim year As Integer = dtDateTime.Year - 1925
                If year = 1 Then
                    wareki = "昭和元年"
                Else
                    wareki = $"昭和{year}年"
                End If
            Else
                ' Years before 1926 get a fixed label.
                wareki = "（和暦未対応）"
            End If

            ' Three lines: the era, the date with its weekday in parentheses, and the 24-hour time
            ' with spaced colons, for example 2024/05/01 (水) and 14 : 05 : 09.
            txtDateTime.Text = $"{wareki}{vbCr}{dtDateTime.ToString("yyyy/MM/dd")} ({dayOfWeeks(dtDateTime.DayOfWeek)}){vbCrLf}{dtDateTime.ToString("HH : mm : ss")}"
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Measures the text once at a test size of 24 and scales linearly, since width grows in
    ''' proportion to font size. For example, text 300 units wide at 24 with a target of 600 gives a
    ''' ratio of 2 and a size of 48. For multi-line text, FormattedText.Width is the widest line.
    ''' </summary>
    Private Sub AdjustFontSizeForArea(textBlock As TextBlock, targetWidth As Double)
        ' 現在のフォントとテキストでのフォントの幅をテストサイズで計測
        Dim text = textBlock.Text
        Dim fontFamily = textBlock.FontFamily
        Dim testFontSize As Double = 24 ' フォントサイズを仮決定
        Dim formattedText As FormattedText = New FormattedText(text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(fontFamily, textBlock.FontStyle, textBlock.FontWeight, textBlock.FontStretch), testFontSize, Brushes.Black, VisualTreeHelper.GetDpi(textBlock).PixelsPerDip)

        ' テストサイズで表示した場合のテキスト幅
        Dim testFontWidth As Double = formattedText.Width

        ' 指定された幅内に収まる倍率を求める
        Dim ratio As Double = targetWidth / testFontWidth

        ' 求めた倍率を適用する
        textBlock.FontSize = testFontSize * ratio
    End Sub

    Private Sub UpdateGridSize()
        Try
            ' Returns unless every LayoutUpdated handler has fired, since the scale below divides
            ' by the calendars' ActualHeight or ActualWidth, which are set only by layout.
            If Not _bIsUpdateRequiredGridLeft OrElse
              Not _bIsUpdateRequiredGridRight OrElse
              Not _bIsUpdateRequiredCalendarCurrent OrElse
              Not _bIsUpdateRequiredCalendarNext Then
                Exit Sub
            End If

            ' GridLeftの幅を設定
            GridLeft.Width = _ScreenWidth / 2 - (GridLeft.Margin.Left + GridLeft.Margin.Right)
            GridLeft.Height = _ScreenHeight - (GridLeft.Margin.Top + GridLeft.Margin.Bottom)

            ' GridRightの幅を設定
            GridRight.Width = _ScreenWidth / 2 - (GridRight.Margin.Left + GridRight.Margin.Right)
            GridRight.Height = _ScreenHeight - (GridRight.Margin.Top + GridRight.Margin.Bottom)

            ' In landscape, the two calendars stack in GridRight, so each is scaled to half its
            ' height; otherwise the width sets the scale. For example, a height of 1000 and a
            ' calendar of 200 including margins gives 500 / 200 = 2.5.
            Dim scale As Double
            If _ScreenWidth > _ScreenHeight Then
                scale = (GridRight.Height / 2) / (calCurrent.ActualHeight + GridRight.Margin.Top + GridRight.Margin.Bottom + calCurrent.Margin.Top + calCurrent.Margin.Bottom)
            Else
                scale = GridRight.Width / (calCurrent.ActualWidth + GridRight.Margin.Left + GridRight.Margin.Right + calCurrent.Margin.Left + calCurrent.Margin.Right)
            End If

            ' One transform is shared by both calendars and the combo box, so all three scale by
            ' the same factor.
            Dim scaleTransform As New ScaleTransform(scale, scale)

            calCurrent.LayoutTransform = scaleTransform
            calNext.LayoutTransform = scaleTransform

            Dim margin = GridRight.Margin
            ' The top margin centers the scaled calendar pair vertically: the height left after
            ' both calendars and the grid's own margins is halved.
            margin.Top = (GridRight.Height - ((calCurrent.ActualHeight * scale + calCurrent.Margin.Bottom) + (calNext.ActualHeight * scale + calNext.Margin.Top)) - GridRight.Margin.Top - GridRight.Margin.Bottom) / 2
            GridRight.Margin = margin

            ' Fits the clock text to the smaller of the left half's width less 45 and its height
            ' less 30.
            AdjustFontSizeForArea(txtDateTime, Math.Min(GridLeft.Width - 45, GridLeft.Height - 30))

            cmbThemeChange.LayoutTransform = scaleTransform
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Counts processes sharing this one's name, itself included, so a first instance gets 1; any
    ''' exception leaves the count at 0.
    ''' </summary>
    Private Function CheckCurrentProcess() As Integer
        Dim iProcessCount As Integer = 0
        Try
            ' 現在のプロセス情報を取得
            Dim currentProcess As Process = Process.GetCurrentProcess()
            iProcessCount = Process.GetProcessesByName(currentProcess.ProcessName).Count()
        Catch ex As Exception
        End Try
        Return iProcessCount
    End Function

    ''' <summary>
    ''' Parses the bytes as a XAML ResourceDictionary, removes each merged dictionary holding the
    ''' CustomAccentId key, then merges the new one. When the loaded XAML defines that key too,
    ''' repeated calls replace the accent instead of stacking dictionaries.
    ''' </summary>
    Private Sub ChangeAccent(resource As Byte())
        Try
            ' Create a MemoryStream from the XAML text
            Using stream As New MemoryStream(resource)

                ' Load the XAML stream as a ResourceDictionary
                Dim resourceDictionary As ResourceDictionary = CType(System.Windows.Markup.XamlReader.Load(stream), ResourceDictionary)

                ' Matches are gathered first because removing from MergedDictionaries inside the
                ' For Each over it would break the enumeration.
                Dim accentColorsToRemove As New List(Of ResourceDictionary)

                For Each dictionary In Application.Current.Resources.MergedDictionaries
                    If dictionary.Contains("CustomAccentId") Then
                        accentColorsToRemove.Add(dictionary)
                    End If
                Next

                ' Remove the accent color resources
                For Each dictionary In accentColorsToRemove
                    Application.Current.Resources.MergedDictionaries.Remove(dictionary)
                Next

                ' Add the XAML resources to the application's resource dictionary
                Application.Current.Resources.MergedDictionaries.Add(resourceDictionary)
            End Using
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
