' Stand-in for the Fluent.Ribbon library, which the package registry does not serve: plain WPF
' controls with only the members that the program uses. Themes/Generic.xaml holds the templates of
' ComboBox and DropDownButton.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("urn:fluent-ribbon", "Fluent")>
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>

Namespace Fluent

    Public Enum RibbonControlSize
        Large
    End Enum

    Public Class RibbonWindow
        Inherits Window
    End Class

    ''' <summary>
    ''' The ribbon's tabs. The Backstage set as Menu is shown as a first tab, "File"; the window
    ''' opens on the tab after it.
    ''' </summary>
    Public Class Ribbon
        Inherits TabControl

        Private _menu As Object
        Public Property Menu As Object
            Get
                Return _menu
            End Get
            Set(value As Object)
                _menu = value
                Items.Insert(0, New TabItem With {.Header = "File", .Content = value})
            End Set
        End Property

        Protected Overrides Sub OnInitialized(e As EventArgs)
            MyBase.OnInitialized(e)
            If _menu IsNot Nothing And Items.Count > 1 Then SelectedIndex = 1
        End Sub
    End Class

    Public Class Backstage
        Inherits ContentControl
    End Class

    ''' <summary>
    ''' The Backstage's buttons, one under the other.
    ''' </summary>
    Public Class BackstageTabControl
        Inherits StackPanel
    End Class

    ''' <summary>
    ''' A ribbon tab whose group boxes stand side by side.
    ''' </summary>
    <ContentProperty("Children")>
    Public Class RibbonTabItem
        Inherits TabItem

        Private ReadOnly panel As New StackPanel With {.Orientation = Orientation.Horizontal}

        Public Sub New()
            Content = panel
        End Sub

        Public ReadOnly Property Children As UIElementCollection
            Get
                Return panel.Children
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A group of a ribbon tab; its children fill columns of the ribbon's height.
    ''' </summary>
    <ContentProperty("Children")>
    Public Class RibbonGroupBox
        Inherits GroupBox

        Private ReadOnly panel As New WrapPanel With {.Orientation = Orientation.Vertical, .MaxHeight = 110}

        Public Sub New()
            Content = panel
        End Sub

        Public ReadOnly Property Children As UIElementCollection
            Get
                Return panel.Children
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A button that shows its Header as its content.
    ''' </summary>
    Public Class Button
        Inherits Controls.Button

        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(Object), GetType(Button),
            New PropertyMetadata(Nothing, Sub(d, e) CType(d, Button).Content = e.NewValue))

        Public Property Header As Object
            Get
                Return GetValue(HeaderProperty)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property

        Public Property Size As RibbonControlSize
    End Class

    ''' <summary>
    ''' A toggle button showing its Header, whose content drops down below it while it is open.
    ''' </summary>
    Public Class DropDownButton
        Inherits ContentControl

        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(Object), GetType(DropDownButton))
        Public Shared ReadOnly IsDropDownOpenProperty As DependencyProperty = DependencyProperty.Register("IsDropDownOpen", GetType(Boolean), GetType(DropDownButton),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(DropDownButton), New FrameworkPropertyMetadata(GetType(DropDownButton)))
        End Sub

        Public Property Header As Object
            Get
                Return GetValue(HeaderProperty)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property

        Public Property IsDropDownOpen As Boolean
            Get
                Return CBool(GetValue(IsDropDownOpenProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsDropDownOpenProperty, value)
            End Set
        End Property

        Public Property Size As RibbonControlSize
    End Class

    ''' <summary>
    ''' A combo box with its Header as a label on its left.
    ''' </summary>
    Public Class ComboBox
        Inherits Controls.ComboBox

        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(Object), GetType(ComboBox))

        Shared Sub New()
            DefaultStyleKeyProperty.OverrideMetadata(GetType(ComboBox), New FrameworkPropertyMetadata(GetType(ComboBox)))
        End Sub

        Public Property Header As Object
            Get
                Return GetValue(HeaderProperty)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property
    End Class

End Namespace
