''' <summary>
''' Stand-in for the WPF Toolkit's charting, which no registry serves here. Not a charting renderer:
''' a Chart shows its title over its series, and a series shows one labelled bar per bound item,
''' as tall as the item's dependent value.
''' </summary>
Public Class Chart
    Inherits ItemsControl

    Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register("Title", GetType(Object), GetType(Chart))

    Public Property Title As Object
        Get
            Return GetValue(TitleProperty)
        End Get
        Set(value As Object)
            SetValue(TitleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' LegendStyle is stored but never applied, and no legend is drawn, while the WPF Toolkit's
    ''' Chart shows a legend styled by it.
    ''' </summary>
    Public Property LegendStyle As Style

    Public Sub New()
        Dim root As New FrameworkElementFactory(GetType(DockPanel))
        root.SetBinding(Panel.BackgroundProperty, New Binding("Background") With {.RelativeSource = RelativeSource.TemplatedParent})
        Dim header As New FrameworkElementFactory(GetType(TextBlock))
        header.SetValue(DockPanel.DockProperty, Dock.Top)
        header.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Center)
        header.SetBinding(TextBlock.TextProperty, New Binding("Title") With {.RelativeSource = RelativeSource.TemplatedParent})
        root.AppendChild(header)
        root.AppendChild(New FrameworkElementFactory(GetType(ItemsPresenter)))
        Template = New ControlTemplate(GetType(Chart)) With {.VisualTree = root}
    End Sub
End Class

''' <summary>The items of a series, one labelled bar each.</summary>
Public MustInherit Class DataPointSeries
    Inherits ItemsControl

    Public Property Title As Object

    Protected Sub ShowItems(independent As BindingBase, dependent As BindingBase)
        Dim row As New FrameworkElementFactory(GetType(StackPanel))
        row.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
        ItemsPanel = New ItemsPanelTemplate(row)
        Dim item As New FrameworkElementFactory(GetType(StackPanel))
        item.SetValue(MarginProperty, New Thickness(4, 0, 4, 0))
        item.SetValue(VerticalAlignmentProperty, VerticalAlignment.Bottom)
        Dim value As New FrameworkElementFactory(GetType(TextBlock))
        value.SetBinding(TextBlock.TextProperty, dependent)
        value.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Center)
        Dim bar As New FrameworkElementFactory(GetType(Rectangle))
        bar.SetValue(WidthProperty, 20.0)
        bar.SetValue(Shape.FillProperty, Brushes.SteelBlue)
        ' The bar's height is the raw dependent value in pixels, with no axis scaling, unlike the
        ' Toolkit's ColumnSeries, which scales bars to an axis.
        bar.SetBinding(HeightProperty, dependent)
        Dim label As New FrameworkElementFactory(GetType(TextBlock))
        label.SetBinding(TextBlock.TextProperty, independent)
        label.SetValue(HorizontalAlignmentProperty, HorizontalAlignment.Center)
        item.AppendChild(value)
        item.AppendChild(bar)
        item.AppendChild(label)
        ItemTemplate = New DataTemplate With {.VisualTree = item}
    End Sub
End Class

Public Class ColumnSeries
    Inherits DataPointSeries

    Public Property IndependentValuePath As String
    Public Property DependentValuePath As String

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        ShowItems(New Binding(IndependentValuePath), New Binding(DependentValuePath))
    End Sub
End Class

''' <summary>
''' Draws the same bars as ColumnSeries, while the Toolkit's LineSeries draws points joined by a
''' line.
''' </summary>
Public Class LineSeries
    Inherits DataPointSeries

    Public Property IndependentValueBinding As Binding
    Public Property DependentValueBinding As Binding

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        ShowItems(IndependentValueBinding, DependentValueBinding)
    End Sub
End Class
