' Stand-in for ComponentOne WPF (C1.WPF.4): assembly attributes and the helpers the stand-in assemblies share.
Imports System.Runtime.CompilerServices
Imports System.Windows.Data
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.componentone.com/winfx/2006/xaml", "C1.WPF")>
<Assembly: InternalsVisibleTo("C1.WPF.DataGrid.4")>
<Assembly: InternalsVisibleTo("C1.WPF.DataGrid.Filters.4")>
<Assembly: InternalsVisibleTo("C1.WPF.Extended.4")>
<Assembly: InternalsVisibleTo("C1.WPF.DateTimeEditors.4")>
<Assembly: InternalsVisibleTo("C1.WPF.Toolbar.4")>
<Assembly: InternalsVisibleTo("C1.WPF.TileView.4")>

Namespace C1.WPF

    ''' <summary>Dependency-property registration and control templates built in code.</summary>
    Friend Module Dp
        ''' <summary>Registers a dependency property of TOwner; changed runs with the new value.</summary>
        Public Function Reg(Of TOwner As DependencyObject, T)(name As String, def As T, Optional changed As Action(Of TOwner, T) = Nothing) As DependencyProperty
            Dim meta As New FrameworkPropertyMetadata(def)
            If changed IsNot Nothing Then meta.PropertyChangedCallback = Sub(d, e) changed(DirectCast(d, TOwner), DirectCast(e.NewValue, T))
            Return DependencyProperty.Register(name, GetType(T), GetType(TOwner), meta)
        End Function

        ''' <summary>Makes template the default look of control type t (whose own DefaultStyleKey keeps theme styles off it).</summary>
        Public Sub UseTemplate(t As Type, root As FrameworkElementFactory)
            Dim tpl As New ControlTemplate(t) With {.VisualTree = root}
            tpl.Seal()
            Control.TemplateProperty.OverrideMetadata(t, New FrameworkPropertyMetadata(tpl))
        End Sub

        ''' <summary>An element of the visual tree of a template.</summary>
        Public Function El(t As Type, Optional name As String = Nothing) As FrameworkElementFactory
            Return If(name Is Nothing, New FrameworkElementFactory(t), New FrameworkElementFactory(t, name))
        End Function

        <Extension>
        Public Function [Set](f As FrameworkElementFactory, dp As DependencyProperty, value As Object) As FrameworkElementFactory
            f.SetValue(dp, value)
            Return f
        End Function

        ''' <summary>Binds dp of the element to property source of the templated control.</summary>
        <Extension>
        Public Function TemplateBinding(f As FrameworkElementFactory, dp As DependencyProperty, source As DependencyProperty, Optional converter As IValueConverter = Nothing, Optional twoWay As Boolean = False) As FrameworkElementFactory
            f.SetBinding(dp, New Binding With {.Path = New PropertyPath(source), .RelativeSource = RelativeSource.TemplatedParent, .Converter = converter,
                                                .Mode = If(twoWay, BindingMode.TwoWay, BindingMode.OneWay)})
            Return f
        End Function

        <Extension>
        Public Function Add(f As FrameworkElementFactory, ParamArray children As FrameworkElementFactory()) As FrameworkElementFactory
            For Each c In children
                f.AppendChild(c)
            Next
            Return f
        End Function

        Public ReadOnly BoolToVisibility As New BooleanToVisibilityConverter()
    End Module

End Namespace
