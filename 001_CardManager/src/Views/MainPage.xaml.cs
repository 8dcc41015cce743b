/*
 * Builds the main smart-card page in code. A left column lists readers whose IsAvailable is true,
 * which can be selected, above the other readers, which are shown disabled. A right column shows
 * card details only while a reader is selected. Every binding uses a "Model." path against the
 * page itself, so replacing Model and raising PropertyChanged refreshes the whole view. Choosing a
 * reader hands it to the view model to switch cards.
 */
using System.Diagnostics.CodeAnalysis;
using CardManager.Classes;
using CardManager.ViewModels;
using CommunityToolkit.Maui.Converters;
using libSmartCard.UI;

namespace CardManager.Views;

public partial class MainPage : BasePage
{private Grid ReadersGrid;
private CollectionView ReadersCollectionView;
private CollectionView EmptyReadersCollectionView;

public MainPageViewModel Model { get; private set; }

public MainPage()
{InitializeComponent();
LoadBaseLayout(Content);
// The page is its own binding context, so every "Model.X" path resolves through the Model
// property.
BindingContext = this;
ReInit();
}

/// <summary>
/// Lists the readers again (those with a card, then the empty ones) and shows the card in use.
/// Global calls it after a card was put in or taken out.
/// </summary>
public void ReInit()
{if (Dispatcher.IsDispatchRequired)
{Dispatcher.Dispatch(ReInit);
// Once the call has been queued on the UI thread, stop here so the model is built only once, on
// that thread.
return;
}
GlobalIni = Global.Instance;
ReaderListItem[] readers = GlobalIni.MyFactory.ListReaders();
var model = new MainPageViewModel
{GlobalIni = GlobalIni,
Readers = readers.Where(r => r.IsAvailable).ToList(),
EmptyReaders = readers.Where(r => !r.IsAvailable).ToList()
};
// Null when there is no card or no available reader matches its reader name, which hides the card
// column.
model.SelectedReader = model.Readers.FirstOrDefault(r => GlobalIni.MyCard != null && r.ReaderName == GlobalIni.MyCard.Reader);
// Failures are only logged, and the model is published anyway with whatever card data it holds.
try
{model.UpdateCardInfo();
}
catch (Exception ex)
{Console.WriteLine("Exception: {0}", ex.Message);
}
Model = model;
// The bindings read the new model only after this notification.
OnPropertyChanged(nameof(Model));
}

protected override bool OnBackButtonPressed()
{// Avoid Disconnect on Back Buttom
ExitRequest();
// Returning true stops the page from being popped; the app quits instead.
return true;
}

private static void ExitRequest()
{Application.Current?.Quit();
}

[MemberNotNull(nameof(ReadersGrid))]
[MemberNotNull(nameof(ReadersCollectionView))]
[MemberNotNull(nameof(EmptyReadersCollectionView))]
private void InitializeComponent()
{Resources = new ResourceDictionary();
Resources.Add("IsNotNullConverter", new IsNotNullConverter());
Resources.Add("InvertedBoolConverter", new InvertedBoolConverter());

var mainGrid = new Grid();
mainGrid.Style = FindResource("MainGrid") as Style;
mainGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
mainGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
mainGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Star });

// readers column
var readersScroll = new ScrollView { Orientation = ScrollOrientation.Both };
Grid.SetColumn(readersScroll, 0);
var readersColumn = new Grid { RowSpacing = 12 };
readersColumn.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
readersColumn.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

var headerStack = new HorizontalStackLayout { Spacing = 6 };
Grid.SetRow(headerStack, 0);
var readerHeader = new Label();
readerHeader.Style = FindResource("HeaderLabel") as Style;
readerHeader.SetBinding(Label.TextProperty, Translate("CardReader"));
headerStack.Children.Add(readerHeader);
var reloadButton = new Button();
reloadButton.Style = FindResource("IconButton") as Style;
reloadButton.Text = "\uF01E";
reloadButton.Clicked += ReloadMain_Clicked;
reloadButton.HorizontalOptions = LayoutOptions.End;
headerStack.Children.Add(reloadButton);
readersColumn.Children.Add(headerStack);

ReadersGrid = new Grid();
Grid.SetRow(ReadersGrid, 1);
ReadersGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
ReadersGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

ReadersCollectionView = new CollectionView();
Grid.SetRow(ReadersCollectionView, 0);
ReadersCollectionView.HorizontalOptions = LayoutOptions.Start;
ReadersCollectionView.SetBinding(ItemsView.ItemsSourceProperty, new Binding("Model.Readers"));
ReadersCollectionView.SetBinding(SelectableItemsView.SelectedItemProperty, new Binding("Model.SelectedReader"));
ReadersCollectionView.SelectionMode = SelectionMode.Single;
ReadersCollectionView.SelectionChanged += SelectedReader_Changed;
ReadersCollectionView.ItemsLayout = new LinearItemsLayout(ItemsLayoutOrientation.Vertical) { ItemSpacing = 6 };
ReadersCollectionView.ItemTemplate = CreateReaderItemTemplate();
ReadersGrid.Children.Add(ReadersCollectionView);

EmptyReadersCollectionView = new CollectionView();
Grid.SetRow(EmptyReadersCollectionView, 1);
EmptyReadersCollectionView.HorizontalOptions = LayoutOptions.Start;
EmptyReadersCollectionView.SetBinding(ItemsView.ItemsSourceProperty, new Binding("Model.EmptyReaders"));
EmptyReadersCollectionView.SelectionMode = SelectionMode.None;
EmptyReadersCollectionView.ItemsLayout = new LinearItemsLayout(ItemsLayoutOrientation.Vertical) { ItemSpacing = 6 };
EmptyReadersCollectionView.ItemTemplate = new DataTemplate(LoadEmptyReaderTemplate);
ReadersGrid.Children.Add(EmptyReadersCollectionView);

readersColumn.Children.Add(ReadersGrid);
readersScroll.Content = readersColumn;
mainGrid.Children.Add(readersScroll);

// separator
var separator = new BoxView { WidthRequest = 1, HorizontalOptions = LayoutOptions.Fill };
Grid.SetColumn(separator, 1);
mainGrid.Children.Add(separator);

// card information column
var cardScroll = new ScrollView { Orientation = ScrollOrientation.Both };
Grid.SetColumn(cardScroll, 2);
var cardColumn = new Grid();
cardColumn.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
cardColumn.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });

var cardHeader = new Label();
Grid.SetRow(cardHeader, 0);
cardHeader.SetBinding(VisualElement.IsVisibleProperty, new Binding("Model.SelectedReader", converter: FindResource("IsNotNullConverter") as IValueConverter));
cardHeader.Style = FindResource("HeaderLabel") as Style;
var readerNameSpan = new Span();
readerNameSpan.SetBinding(Span.TextProperty, new Binding("Model.SelectedReader.ReaderName"));
var cardInformationSpan = new Span();
cardInformationSpan.SetBinding(Span.TextProperty, Translate("GeneralCardInformation"));
var formattedHeader = new FormattedString();
formattedHeader.Spans.Add(readerNameSpan);
formattedHeader.Spans.Add(new Span { Text = " - " });
formattedHeader.Spans.Add(cardInformationSpan);
cardHeader.FormattedText = formattedHeader;
cardColumn.Children.Add(cardHeader);

var cardDetails = new Grid();
Grid.SetRow(cardDetails, 1);
cardDetails.SetBinding(VisualElement.IsVisibleProperty, new Binding("Model.SelectedReader", converter: FindResource("IsNotNullConverter") as IValueConverter));
cardDetails.Margin = new Thickness(0, 12, 0, 0);
cardDetails.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
cardDetails.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });

var cardBorder = new Border();
Grid.SetRow(cardBorder, 0);
Grid.SetColumn(cardBorder, 0);
cardBorder.Style = FindResource("ContentView") as Style;

var infoGrid = new Grid { RowSpacing = 3, ColumnSpacing = 6 };
for (var i = 0; i < 7; i++)
{infoGrid.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
}
infoGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
infoGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });

AddInfoRow(infoGrid, 0, "CardNumber_Label", "Model.Cardnumber");
AddInfoRow(infoGrid, 1, "CardType_Label", "Model.Cardtype");
AddInfoRow(infoGrid, 2, "ChipType_Label", "Model.ChipType");
AddInfoRow(infoGrid, 3, "ATR_Label", "Model.ATR");
AddInfoRow(infoGrid, 4, "FreeMemory_Label", "Model.Freememory");
AddInfoRow(infoGrid, 5, "TotalMemory_Label", "Model.Cardmemory");
AddInfoRow(infoGrid, 6, "TCOSVersion_Label", "Model.TCOSVersion");

cardBorder.Content = infoGrid;
cardDetails.Children.Add(cardBorder);
cardColumn.Children.Add(cardDetails);
cardScroll.Content = cardColumn;
mainGrid.Children.Add(cardScroll);

Content = mainGrid;
}

private static void AddInfoRow(Grid grid, int row, string captionName, string valuePath)
{var caption = new Label();
Grid.SetRow(caption, row);
Grid.SetColumn(caption, 0);
caption.SetBinding(Label.TextProperty, Translate(captionName));
grid.Children.Add(caption);
var value = new Label();
Grid.SetRow(value, row);
Grid.SetColumn(value, 1);
value.SetBinding(Label.TextProperty, new Binding(valuePath, BindingMode.OneWay));
grid.Children.Add(value);
}

private static BindingBase Translate(string name)
{var extension = new TranslateExtension { Name = name };
return ((IMarkupExtension<BindingBase>)extension).ProvideValue(null!);
}

/// <summary>
/// Page resources are searched first, then application resources; a missing key yields null, so the
/// style casts give null.
/// </summary>
private object? FindResource(string key)
{if (Resources.TryGetValue(key, out var value))
{return value;
}
if (Application.Current != null && Application.Current.Resources.TryGetValue(key, out value))
{return value;
}
return null;
}

private DataTemplate CreateReaderItemTemplate()
{return new DataTemplate(() =>
{var stack = new VerticalStackLayout
{Style = FindResource("CollectionViewMenuStack") as Style
};
// Readers whose IsTCOS is false are shown but disabled.
stack.SetBinding(VisualElement.IsEnabledProperty, "IsTCOS");

var label = new Label();
label.SetBinding(Label.TextProperty, "ReaderName");
label.Style = FindResource("CollectionViewMenuItemLabel") as Style;
label.SetBinding(VisualElement.IsEnabledProperty, "IsTCOS");

stack.Children.Add(label);
return stack;
});
}

private object LoadEmptyReaderTemplate()
{VerticalStackLayout stack = new VerticalStackLayout();
stack.SetDynamicResource(VisualElement.StyleProperty, "CollectionViewMenuStack");
stack.IsEnabled = false;

Label l = new Label();
l.SetBinding(Label.TextProperty, new Binding("ReaderName"));
l.SetDynamicResource(VisualElement.StyleProperty, "CollectionViewMenuItemLabel");
l.IsEnabled = false;

stack.Children.Add(l);
return stack;
}

/// <summary>
/// Reloads the readers and the card from the start.
/// </summary>
private void ReloadMain_Clicked(object? sender, EventArgs e)
{Global.ReInit();
// The shared Global state is reset first, so the reader list below is read fresh.
ReInit();
}

private void SelectedReader_Changed(object? sender, SelectionChangedEventArgs e)
{if (e.CurrentSelection != null && e.CurrentSelection.FirstOrDefault() is ReaderListItem reader)
{Model.SelectedReader = reader;
Model.ChangeReader();
}
}
}
