' Stand-in for ComponentOne WPF (C1.WPF.4): C1Window (a floating window hosting Content) and C1MessageBox.
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents

Namespace C1.WPF

    ''' <summary>New value of a changed property.</summary>
    Public Class PropertyChangedEventArgs(Of T)
        Inherits EventArgs
        Public Sub New(newValue As T)
            Me.NewValue = newValue
        End Sub
        Public ReadOnly Property NewValue As T
    End Class

    ''' <summary>Event data naming the element the event comes from.</summary>
    Public Class SourcedEventArgs
        Inherits EventArgs
        Public Sub New()
        End Sub
        Public Sub New(source As Object)
            Me.Source = source
        End Sub
        Public Property Source As Object
    End Class

    Public Class C1HeaderedContentControl
        Inherits HeaderedContentControl
    End Class

    Public Enum C1WindowState
        Floating
        Minimized
        Maximized
    End Enum

    ''' <summary>
    ''' A window with a header bar (title, minimize, maximize and close buttons) around Content. Show and
    ''' ShowModal put it in a borderless WPF window over the main window and return at once; ShowModal
    ''' disables the other windows of the application until it closes. Closing can be cancelled; Closed
    ''' follows. It outlives the window that opened it, which is active again when a modal one closes.
    ''' </summary>
    <TemplatePart(Name:="PART_Header", Type:=GetType(FrameworkElement)), TemplatePart(Name:="PART_Close", Type:=GetType(ButtonBase))>
    Public Class C1Window
        Inherits C1HeaderedContentControl

        Public Shared ReadOnly ShowMaximizeButtonProperty As DependencyProperty = Reg(Of C1Window, Boolean)("ShowMaximizeButton", True)
        Public Shared ReadOnly ShowMinimizeButtonProperty As DependencyProperty = Reg(Of C1Window, Boolean)("ShowMinimizeButton", True)
        Public Shared ReadOnly HeaderFontSizeProperty As DependencyProperty = Reg(Of C1Window, Double)("HeaderFontSize", 12.0)
        Public Shared ReadOnly IsResizableProperty As DependencyProperty = Reg(Of C1Window, Boolean)("IsResizable", True, Sub(w, v) w.ApplyResizeMode())
        Public Shared ReadOnly IsDraggableProperty As DependencyProperty = Reg(Of C1Window, Boolean)("IsDraggable", True)
        Public Shared ReadOnly IsActiveProperty As DependencyProperty = Reg(Of C1Window, Boolean)("IsActive", False, Sub(w, v) If v AndAlso w._host IsNot Nothing Then w._host.Activate())

        Private _host As Window
        Private _disabled As List(Of Window)
        Private _opener As Window
        Private _closing As Boolean
        Private _center As Boolean
        Private _state As C1WindowState = C1WindowState.Floating
        Private _restoreSize As Size

        Shared Sub New()
            Dim headerButton = Function(name As String, glyph As Char) El(GetType(Button), name).
                Set(DockPanel.DockProperty, Dock.Right).Set(ContentProperty, CStr(glyph)).Set(WidthProperty, 30.0).Set(PaddingProperty, New Thickness(0, 2, 0, 2)).
                Set(BorderThicknessProperty, New Thickness(0)).Set(BackgroundProperty, Brushes.Transparent).Set(FocusableProperty, False)
            DefaultStyleKeyProperty.OverrideMetadata(GetType(C1Window), New FrameworkPropertyMetadata(GetType(C1Window)))
            UseTemplate(GetType(C1Window), El(GetType(Border)).TemplateBinding(Border.BackgroundProperty, BackgroundProperty).TemplateBinding(Border.BorderBrushProperty, BorderBrushProperty).
                TemplateBinding(Border.BorderThicknessProperty, BorderThicknessProperty).Add(El(GetType(DockPanel)).Add(
                    El(GetType(DockPanel), "PART_Header").Set(DockPanel.DockProperty, Dock.Top).Set(Panel.BackgroundProperty, New SolidColorBrush(Color.FromRgb(&HE4, &HE9, &HF0))).Add(
                        headerButton("PART_Close", ChrW(&H2715)),
                        headerButton("PART_Maximize", ChrW(&H25A1)).TemplateBinding(VisibilityProperty, ShowMaximizeButtonProperty, BoolToVisibility),
                        headerButton("PART_Minimize", ChrW(&H2013)).TemplateBinding(VisibilityProperty, ShowMinimizeButtonProperty, BoolToVisibility),
                        El(GetType(ContentPresenter)).TemplateBinding(ContentPresenter.ContentProperty, HeaderProperty).Set(MarginProperty, New Thickness(8, 4, 8, 4)).
                            Set(VerticalAlignmentProperty, VerticalAlignment.Center).TemplateBinding(TextElement.FontSizeProperty, HeaderFontSizeProperty)),
                    El(GetType(ContentPresenter)).TemplateBinding(ContentPresenter.ContentProperty, ContentProperty).TemplateBinding(MarginProperty, PaddingProperty))))
            BackgroundProperty.OverrideMetadata(GetType(C1Window), New FrameworkPropertyMetadata(Brushes.White))
            BorderBrushProperty.OverrideMetadata(GetType(C1Window), New FrameworkPropertyMetadata(New SolidColorBrush(Color.FromRgb(&H8E, &H99, &HA8))))
            BorderThicknessProperty.OverrideMetadata(GetType(C1Window), New FrameworkPropertyMetadata(New Thickness(1)))
        End Sub

        Public Event Closed As EventHandler
        Public Event Closing As EventHandler(Of CancelEventArgs)
        Public Event WindowStateChanged As EventHandler(Of PropertyChangedEventArgs(Of C1WindowState))

        Public Property ShowMaximizeButton As Boolean
            Get
                Return CBool(GetValue(ShowMaximizeButtonProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowMaximizeButtonProperty, value)
            End Set
        End Property
        Public Property ShowMinimizeButton As Boolean
            Get
                Return CBool(GetValue(ShowMinimizeButtonProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowMinimizeButtonProperty, value)
            End Set
        End Property
        Public Property HeaderFontSize As Double
            Get
                Return CDbl(GetValue(HeaderFontSizeProperty))
            End Get
            Set(value As Double)
                SetValue(HeaderFontSizeProperty, value)
            End Set
        End Property
        Public Property IsResizable As Boolean
            Get
                Return CBool(GetValue(IsResizableProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsResizableProperty, value)
            End Set
        End Property
        Public Property IsDraggable As Boolean
            Get
                Return CBool(GetValue(IsDraggableProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsDraggableProperty, value)
            End Set
        End Property
        Public Property IsActive As Boolean
            Get
                Return CBool(GetValue(IsActiveProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsActiveProperty, value)
            End Set
        End Property

        ''' <summary>Floating (normal), Minimized or Maximized; setting it changes the shown window.</summary>
        Public Property WindowState As C1WindowState
            Get
                Return _state
            End Get
            Set(value As C1WindowState)
                SetState(value)
            End Set
        End Property

        Public Sub Show()
            If _host IsNot Nothing Then
                _host.Activate()
                Return
            End If
            _host = New Window With {
                .WindowStyle = WindowStyle.None,
                .SizeToContent = SizeToContent.WidthAndHeight,
                .ShowInTaskbar = ShowMinimizeButton,
                .Title = If(Header Is Nothing, "", Header.ToString())
            }
            ' Owned by the main window, not by another C1Window's: WPF closes owned windows with their owner.
            _opener = ActiveWindow()
            Dim owner As Window = If(Application.Current Is Nothing, Nothing, Application.Current.MainWindow)
            If owner IsNot Nothing AndAlso owner.IsVisible Then _host.Owner = owner
            _host.WindowStartupLocation = If(_center OrElse _host.Owner Is Nothing, WindowStartupLocation.CenterScreen, WindowStartupLocation.CenterOwner)
            ApplyResizeMode()
            AddHandler _host.Closing, AddressOf HostClosing
            AddHandler _host.Closed, AddressOf HostClosed
            AddHandler _host.StateChanged, AddressOf HostStateChanged
            AddHandler _host.SizeChanged, Sub(s, e)
                                              ' Once the user resizes, the window no longer follows the content's size.
                                              If _host IsNot Nothing AndAlso _host.SizeToContent = SizeToContent.Manual AndAlso _state = C1WindowState.Floating Then
                                                  Width = Double.NaN
                                                  Height = Double.NaN
                                              End If
                                          End Sub
            _host.Content = Me
            _host.Show()
            _host.Activate()
        End Sub

        Public Sub ShowModal()
            Dim wasShown As Boolean = _host IsNot Nothing
            Show()
            If wasShown OrElse Application.Current Is Nothing Then Return
            _disabled = New List(Of Window)
            For Each w As Window In Application.Current.Windows
                If w IsNot _host AndAlso w.IsEnabled Then
                    w.IsEnabled = False
                    _disabled.Add(w)
                End If
            Next
        End Sub

        Public Sub Close()
            If _host Is Nothing Then Return
            If Not _closing Then
                _host.Close()
            Else
                ' Called from a Closing handler: WPF refuses a Close while the window closes, so it
                ' follows once the handler has run, unless the window has closed by then.
                Dim host As Window = _host
                host.Dispatcher.BeginInvoke(Sub() If _host Is host Then host.Close())
            End If
        End Sub

        Public Sub CenterOnScreen()
            _center = True
            If _host IsNot Nothing AndAlso _host.IsLoaded Then
                Dim area As Rect = SystemParameters.WorkArea
                _host.Left = area.Left + (area.Width - _host.ActualWidth) / 2
                _host.Top = area.Top + (area.Height - _host.ActualHeight) / 2
            End If
        End Sub

        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            Dim hdr = TryCast(GetTemplateChild("PART_Header"), FrameworkElement)
            If hdr IsNot Nothing Then
                AddHandler hdr.MouseLeftButtonDown, Sub(s, e)
                                                        If _host Is Nothing Then Return
                                                        If e.ClickCount = 2 AndAlso ShowMaximizeButton Then
                                                            SetState(If(_state = C1WindowState.Maximized, C1WindowState.Floating, C1WindowState.Maximized))
                                                        ElseIf IsDraggable AndAlso _state <> C1WindowState.Maximized Then
                                                            _host.DragMove()
                                                        End If
                                                    End Sub
            End If
            Dim part = Sub(name As String, act As Action)
                           Dim b = TryCast(GetTemplateChild(name), ButtonBase)
                           If b IsNot Nothing Then AddHandler b.Click, Sub(s, e) act()
                       End Sub
            part("PART_Close", AddressOf Close)
            part("PART_Minimize", Sub() SetState(C1WindowState.Minimized))
            part("PART_Maximize", Sub() SetState(If(_state = C1WindowState.Maximized, C1WindowState.Floating, C1WindowState.Maximized)))
        End Sub

        Protected Overrides Sub OnHeaderChanged(oldHeader As Object, newHeader As Object)
            MyBase.OnHeaderChanged(oldHeader, newHeader)
            If _host IsNot Nothing Then _host.Title = If(newHeader Is Nothing, "", newHeader.ToString())
        End Sub

        Private Shared Function ActiveWindow() As Window
            If Application.Current Is Nothing Then Return Nothing
            Dim active As Window = Nothing
            For Each w As Window In Application.Current.Windows
                If w.IsActive AndAlso w.IsVisible Then active = w
            Next
            If active Is Nothing AndAlso Application.Current.MainWindow IsNot Nothing AndAlso Application.Current.MainWindow.IsVisible Then active = Application.Current.MainWindow
            Return active
        End Function

        Private Sub ApplyResizeMode()
            If _host Is Nothing Then Return
            If IsResizable Then
                _host.ResizeMode = ResizeMode.CanResizeWithGrip
            Else
                _host.ResizeMode = If(ShowMinimizeButton, ResizeMode.CanMinimize, ResizeMode.NoResize)
            End If
        End Sub

        Private Sub SetState(state As C1WindowState)
            If _host Is Nothing Then Return
            _host.WindowState = If(state = C1WindowState.Maximized, System.Windows.WindowState.Maximized, If(state = C1WindowState.Minimized, System.Windows.WindowState.Minimized, System.Windows.WindowState.Normal))
        End Sub

        Private Sub HostStateChanged(sender As Object, e As EventArgs)
            Dim old As C1WindowState = _state
            _state = If(_host.WindowState = System.Windows.WindowState.Maximized, C1WindowState.Maximized, If(_host.WindowState = System.Windows.WindowState.Minimized, C1WindowState.Minimized, C1WindowState.Floating))
            If _state = old Then Return
            If _state = C1WindowState.Maximized Then
                ' The content fills the maximized window; its own size comes back on restore.
                _restoreSize = New Size(Width, Height)
                Width = Double.NaN
                Height = Double.NaN
            ElseIf old = C1WindowState.Maximized Then
                Width = _restoreSize.Width
                Height = _restoreSize.Height
            End If
            RaiseEvent WindowStateChanged(Me, New PropertyChangedEventArgs(Of C1WindowState)(_state))
        End Sub

        Private Sub HostClosing(sender As Object, e As CancelEventArgs)
            _closing = True
            Try
                RaiseEvent Closing(Me, e)
            Finally
                _closing = False
            End Try
        End Sub

        Private Sub HostClosed(sender As Object, e As EventArgs)
            Dim host As Window = _host
            _host = Nothing
            If _disabled IsNot Nothing Then
                For Each w In _disabled
                    w.IsEnabled = True
                Next
                _disabled = Nothing
                Dim back As Window = If(_opener IsNot Nothing AndAlso _opener.IsVisible, _opener, host.Owner)
                If back IsNot Nothing Then back.Activate()
            End If
            host.Content = Nothing
            _state = C1WindowState.Floating
            RaiseEvent Closed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Enum C1MessageBoxButton
        OK = 0
        OKCancel = 1
        YesNoCancel = 3
        YesNo = 4
    End Enum

    Public Enum C1MessageBoxIcon
        None = 0
        [Error] = 1
        Warning = 2
        Information = 3
        Question = 4
        Exclamation = 5
        Alert = 6
        Asterisk = 7
        Tip = 8
        [Stop] = 9
        Check = 10
    End Enum

    ''' <summary>
    ''' A message box in a C1Window. Show returns at once; the callback receives the button pressed
    ''' (closing the window counts as Cancel, No or OK, whichever the buttons offer).
    ''' </summary>
    Public NotInheritable Class C1MessageBox
        Private Sub New()
        End Sub

        ''' <summary>Style for the box's content panel (a Grid).</summary>
        Public Shared Property ContentStyle As Style
        ''' <summary>Style for the box's C1Window.</summary>
        Public Shared Property WindowStyle As Style

        Public Shared Sub Show(messageBoxText As String, Optional title As String = "", Optional button As C1MessageBoxButton = C1MessageBoxButton.OK, Optional icon As C1MessageBoxIcon = C1MessageBoxIcon.None, Optional callback As Action(Of MessageBoxResult) = Nothing)
            Dim win As New C1Window With {.Header = title, .ShowMinimizeButton = False, .ShowMaximizeButton = False, .IsResizable = False}
            If WindowStyle IsNot Nothing AndAlso WindowStyle.TargetType.IsInstanceOfType(win) Then win.Style = WindowStyle
            Dim panel As New Grid With {.Margin = New Thickness(12), .MinWidth = 240}
            panel.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            panel.ColumnDefinitions.Add(New ColumnDefinition)
            panel.RowDefinitions.Add(New RowDefinition)
            panel.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            If ContentStyle IsNot Nothing AndAlso ContentStyle.TargetType.IsInstanceOfType(panel) Then panel.Style = ContentStyle
            Dim glyph As TextBlock = IconGlyph(icon)
            If glyph IsNot Nothing Then panel.Children.Add(glyph)
            Dim text As New TextBlock With {.Text = messageBoxText, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 480, .VerticalAlignment = VerticalAlignment.Center}
            Grid.SetColumn(text, 1)
            panel.Children.Add(text)
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 12, 0, 0)}
            Grid.SetRow(buttons, 1)
            Grid.SetColumnSpan(buttons, 2)
            panel.Children.Add(buttons)

            Dim choices As New List(Of MessageBoxResult)
            Select Case button
                Case C1MessageBoxButton.OKCancel : choices.AddRange({MessageBoxResult.OK, MessageBoxResult.Cancel})
                Case C1MessageBoxButton.YesNo : choices.AddRange({MessageBoxResult.Yes, MessageBoxResult.No})
                Case C1MessageBoxButton.YesNoCancel : choices.AddRange({MessageBoxResult.Yes, MessageBoxResult.No, MessageBoxResult.Cancel})
                Case Else : choices.Add(MessageBoxResult.OK)
            End Select
            ' Until a button is pressed the answer is the last button's: Cancel, No or OK.
            Dim result As MessageBoxResult = choices(choices.Count - 1)
            For Each choice In choices
                Dim c As MessageBoxResult = choice
                Dim b As New Button With {.Content = c.ToString(), .MinWidth = 72, .Margin = New Thickness(6, 0, 0, 0), .IsDefault = (c = choices(0)), .IsCancel = (c = result AndAlso choices.Count > 1)}
                AddHandler b.Click, Sub(s, e)
                                        result = c
                                        win.Close()
                                    End Sub
                buttons.Children.Add(b)
            Next
            AddHandler win.Closed, Sub(s, e) If callback IsNot Nothing Then callback(result)
            win.Content = panel
            win.CenterOnScreen()
            win.ShowModal()
        End Sub

        Private Shared Function IconGlyph(icon As C1MessageBoxIcon) As TextBlock
            Dim symbol As String, color As Color
            Select Case icon
                Case C1MessageBoxIcon.Error, C1MessageBoxIcon.Stop : symbol = ChrW(&H2716) : color = Colors.Firebrick
                Case C1MessageBoxIcon.Warning, C1MessageBoxIcon.Exclamation, C1MessageBoxIcon.Alert : symbol = ChrW(&H26A0) : color = Colors.DarkOrange
                Case C1MessageBoxIcon.Information, C1MessageBoxIcon.Asterisk, C1MessageBoxIcon.Tip : symbol = ChrW(&H2139) : color = Colors.SteelBlue
                Case C1MessageBoxIcon.Question : symbol = "?" : color = Colors.SteelBlue
                Case C1MessageBoxIcon.Check : symbol = ChrW(&H2714) : color = Colors.SeaGreen
                Case Else : Return Nothing
            End Select
            Return New TextBlock With {.Text = symbol, .FontSize = 28, .FontWeight = FontWeights.Bold, .Foreground = New SolidColorBrush(color), .Margin = New Thickness(0, 0, 12, 0), .VerticalAlignment = VerticalAlignment.Top}
        End Function
    End Class

End Namespace
