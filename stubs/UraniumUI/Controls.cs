// Stand-in for UraniumUI's DataGrid and TabView: plain MAUI views built from MAUI controls
// (a header row and one row per item; tab headers and the selected tab's content).
using System.Collections;
using System.Collections.ObjectModel;
using System.Windows.Input;
using Microsoft.Maui.Controls;

[assembly: XmlnsDefinition("http://schemas.enisn-projects.io/dotnet/maui/uraniumui/material", "UraniumUI.Material.Controls")]

namespace UraniumUI.Material.Controls;

public class DataGridColumn : BindableObject
{
    public static readonly BindableProperty IsVisibleProperty = BindableProperty.Create(nameof(IsVisible), typeof(bool), typeof(DataGridColumn), true,
        propertyChanged: (b, o, n) => ((DataGridColumn)b).Changed?.Invoke());

    public string Title { get; set; } = "";
    public BindingBase? ValueBinding { get; set; }
    public DataTemplate? CellItemTemplate { get; set; }
    public bool IsVisible { get => (bool)GetValue(IsVisibleProperty); set => SetValue(IsVisibleProperty, value); }

    internal Action? Changed;
}

public class DataGrid : ContentView
{
    /// <summary>
    /// The grid is rebuilt only when ItemsSource itself is replaced, so adding or removing items in
    /// the same list does not redraw it in this stub, unlike UraniumUI, which follows the changes
    /// of an INotifyCollectionChanged list.
    /// </summary>
    public static readonly BindableProperty ItemsSourceProperty = BindableProperty.Create(nameof(ItemsSource), typeof(IList), typeof(DataGrid),
        propertyChanged: (b, o, n) => ((DataGrid)b).Build());

    public DataGrid()
    {
        Columns.CollectionChanged += (s, e) =>
        {
            foreach (DataGridColumn c in Columns) c.Changed = Build;
            Build();
        };
    }

    public ObservableCollection<DataGridColumn> Columns { get; } = new();
    public IList? ItemsSource { get => (IList?)GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }

    void Build()
    {
        var grid = new Grid { ColumnSpacing = 6 };
        var columns = Columns.Where(c => c.IsVisible).ToList();
        var items = ItemsSource?.Cast<object>().ToList() ?? new List<object>();
        foreach (var _ in columns) grid.ColumnDefinitions.Add(new ColumnDefinition(GridLength.Auto));
        for (int r = 0; r <= items.Count; r++) grid.RowDefinitions.Add(new RowDefinition(GridLength.Auto));
        for (int c = 0; c < columns.Count; c++)
        {
            grid.Add(new Label { Text = columns[c].Title, FontAttributes = FontAttributes.Bold }, c, 0);
            for (int r = 0; r < items.Count; r++)
            {
                View cell;
                if (columns[c].CellItemTemplate != null)
                    cell = (View)columns[c].CellItemTemplate!.CreateContent();
                else
                {
                    cell = new Label();
                    // A binding serves one target, so each cell gets its own copy of the column's.
                    if (columns[c].ValueBinding is Binding b) cell.SetBinding(Label.TextProperty, new Binding(b.Path, b.Mode, b.Converter, b.ConverterParameter, b.StringFormat));
                }
                cell.BindingContext = items[r];
                grid.Add(cell, c, r + 1);
            }
        }
        Content = grid;
    }
}

[ContentProperty(nameof(Content))]
public class TabItem : BindableObject
{
    public static readonly BindableProperty TitleProperty = BindableProperty.Create(nameof(Title), typeof(string), typeof(TabItem));
    public static readonly BindableProperty IsSelectedProperty = BindableProperty.Create(nameof(IsSelected), typeof(bool), typeof(TabItem), false);

    public TabItem() => Command = new Command(() => TabView?.Select(this));

    public string Title { get => (string)GetValue(TitleProperty); set => SetValue(TitleProperty, value); }
    public bool IsSelected { get => (bool)GetValue(IsSelectedProperty); internal set => SetValue(IsSelectedProperty, value); }
    public View? Content { get; set; }
    public ICommand Command { get; }

    internal TabView? TabView;
}

[ContentProperty(nameof(Items))]
public class TabView : ContentView
{
    public static readonly BindableProperty SelectedTabProperty = BindableProperty.Create(nameof(SelectedTab), typeof(TabItem), typeof(TabView),
        propertyChanged: (b, o, n) => ((TabView)b).Build());

    public TabView()
    {
        Items.CollectionChanged += (s, e) =>
        {
            foreach (var item in Items) item.TabView = this;
            if (SelectedTab == null || !Items.Contains(SelectedTab)) SelectedTab = Items.FirstOrDefault();
            else Build();
        };
    }

    public ObservableCollection<TabItem> Items { get; } = new();
    public static readonly BindableProperty TabHeaderItemTemplateProperty = BindableProperty.Create(nameof(TabHeaderItemTemplate), typeof(DataTemplate), typeof(TabView),
        propertyChanged: (b, o, n) => ((TabView)b).Build());

    public DataTemplate? TabHeaderItemTemplate { get => (DataTemplate?)GetValue(TabHeaderItemTemplateProperty); set => SetValue(TabHeaderItemTemplateProperty, value); }
    public TabItem? SelectedTab { get => (TabItem?)GetValue(SelectedTabProperty); set => SetValue(SelectedTabProperty, value); }

    internal void Select(TabItem item) => SelectedTab = item;

    protected override void OnBindingContextChanged()
    {
        base.OnBindingContextChanged();
        foreach (var item in Items)
        {
            item.BindingContext = BindingContext;
            if (item.Content != null) item.Content.BindingContext = BindingContext;
        }
    }

    void Build()
    {
        var headers = new HorizontalStackLayout { Spacing = 6 };
        foreach (var item in Items)
        {
            item.IsSelected = item == SelectedTab;
            View header;
            if (TabHeaderItemTemplate != null) header = (View)TabHeaderItemTemplate.CreateContent();
            else
            {
                var button = new Button();
                button.SetBinding(Button.TextProperty, nameof(TabItem.Title));
                button.SetBinding(Button.CommandProperty, nameof(TabItem.Command));
                header = button;
            }
            header.BindingContext = item;
            headers.Add(header);
        }
        var stack = new VerticalStackLayout { headers };
        if (SelectedTab?.Content != null) stack.Add(SelectedTab.Content);
        Content = stack;
    }
}
