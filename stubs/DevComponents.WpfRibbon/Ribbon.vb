' Stand-in for the DevComponents WPF ribbon (not served here). Each class derives from the WPF
' control it stands for, with only the members that 006's WpfRibbon.xaml and DevCompRibbon.vb use.
Imports System.Windows.Markup

''' <summary>
''' The ribbon: a TabControl of RibbonTabs with an application menu.
''' </summary>
Public Class Ribbon
    Inherits TabControl

    Public Property ApplicationMenu As ApplicationMenu

End Class

''' <summary>
''' The ribbon's application menu: a menu item whose opening raises PopupOpened.
''' </summary>
Public Class ApplicationMenu
    Inherits MenuItem

    Public Shared ReadOnly PopupOpenedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("PopupOpened", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ApplicationMenu))

    Public Custom Event PopupOpened As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            [AddHandler](PopupOpenedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            [RemoveHandler](PopupOpenedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Whether a double click on the menu's button closes the window.
    ''' </summary>
    Public Property DoubleClickClose As Boolean = True

    Protected Overrides Sub OnSubmenuOpened(e As RoutedEventArgs)
        MyBase.OnSubmenuOpened(e)
        RaiseEvent PopupOpened(Me, New RoutedEventArgs(PopupOpenedEvent, Me))
    End Sub

End Class

''' <summary>
''' A ribbon button: a menu item, so it has Header, IsChecked, Click, Command and sub-items.
''' </summary>
Public Class ButtonDropDown
    Inherits MenuItem
End Class

''' <summary>
''' A ribbon tab. Its content is a row of the bars written inside it.
''' </summary>
<ContentProperty("Bars")>
Public Class RibbonTab
    Inherits TabItem

    Private ReadOnly _panel As New StackPanel With {.Orientation = Orientation.Horizontal}

    Public Sub New()
        Content = _panel
    End Sub

    Public ReadOnly Property Bars As UIElementCollection
        Get
            Return _panel.Children
        End Get
    End Property

End Class

''' <summary>
''' A group of controls with a caption on a ribbon tab.
''' </summary>
Public Class RibbonBar
    Inherits HeaderedItemsControl
End Class

''' <summary>
''' Template part: the border round the ribbon's panel.
''' </summary>
Public Class RibbonBorder
    Inherits Border
End Class

''' <summary>
''' Template part: the panel holding the ribbon's content.
''' </summary>
Public Class RibbonContentPanel
    Inherits StackPanel
End Class

''' <summary>
''' Template part: the ribbon's background, whose own template holds the title panel.
''' </summary>
Public Class RibbonBackgroundChrome
    Inherits Control
End Class

''' <summary>
''' Template part: the panel showing the title.
''' </summary>
Public Class TitlePanel
    Inherits StackPanel
End Class
