using CommunityToolkit.Maui.Converters;
using Microsoft.Maui.Controls.Xaml;
using UraniumUI.Dialogs;

namespace CardManager.Views
{
    public partial class PinHandling : BasePage
    {
        private void InitializeComponent ()
        {
            var isNotNullConverter = new IsNotNullConverter ();
            var invertedBoolConverter = new InvertedBoolConverter ();
            // The converters are created once and shared by every binding that uses them on this
            // page.
            Resources = new ResourceDictionary
            {
                { "IsNotNullConverter", isNotNullConverter },
                { "InvertedBoolConverter", invertedBoolConverter }
            };

            // Throws if the application or the named style is missing; the page is built only
            // after the application resources have been loaded.
            static Style StyleOf (string key) => (Style) Application.Current!.Resources [key];

            // The translate extension is resolved once here into a binding, so labels follow later
            // language changes through that binding rather than keeping a fixed string.
            static BindingBase Translate (string name) =>
                ((IMarkupExtension<BindingBase>) new TranslateExtension { Name = name }).ProvideValue (null!);

            // Passing 0 for rows or columns leaves that definition collection empty, and the grid
            // then uses its implicit single row or column.
            static Grid AutoGrid (int rows, int columns)
            {
                var grid = new Grid ();
                for (int i = 0; i < rows; i++)
                    grid.RowDefinitions.Add (new RowDefinition (GridLength.Auto));
                for (int i = 0; i < columns; i++)
                    grid.ColumnDefinitions.Add (new ColumnDefinition (GridLength.Auto));
                return grid;
            }

            static Label TextLabel (BindingBase text)
            {
                var label = new Label ();
                label.SetBinding (Label.TextProperty, text);
                return label;
            }

            // Enablement comes from a model property path, so the buttons enable and disable with
            // the model's state and not in these handlers.
            static Button ActionButton (string isEnabledPath, string textName, EventHandler clicked)
            {
                var button = new Button { VerticalOptions = LayoutOptions.Center, HorizontalOptions = LayoutOptions.Center };
                button.SetBinding (VisualElement.IsEnabledProperty, new Binding (isEnabledPath));
                button.SetBinding (Button.TextProperty, Translate (textName));
                button.Clicked += clicked;
                return button;
            }

            // Three columns: the list, a one-pixel divider, and the detail area that takes the
            // remaining width.
            var mainGrid = new Grid { Style = StyleOf ("MainGrid") };
            mainGrid.RowDefinitions.Add (new RowDefinition (GridLength.Star));
            mainGrid.ColumnDefinitions.Add (new ColumnDefinition (GridLength.Auto));
            mainGrid.ColumnDefinitions.Add (new ColumnDefinition (GridLength.Auto));
            mainGrid.ColumnDefinitions.Add (new ColumnDefinition (GridLength.Star));

            // List of PINs and cryptographic keys
            var listScroll = new ScrollView { Orientation = ScrollOrientation.Both };
            var listStack = new VerticalStackLayout ();
            var pinsHeader = TextLabel (Translate ("Pins"));
            pinsHeader.Style = StyleOf ("HeaderLabel");
            listStack.Children.Add (pinsHeader);

            PinAndCrKeyCollectionView = new CollectionView
            {
                Margin = new Thickness (0, 12, 0, 0),
                HorizontalOptions = LayoutOptions.Start,
                SelectionMode = SelectionMode.Single,
                ItemsLayout = new LinearItemsLayout (ItemsLayoutOrientation.Vertical) { ItemSpacing = 6 },
                ItemTemplate = new DataTemplate (CreatePinOrCrKeyItem)
            };
            PinAndCrKeyCollectionView.SetBinding (ItemsView.ItemsSourceProperty, new Binding ("Model.PinAndCrKeyInfos"));
            PinAndCrKeyCollectionView.SetBinding (SelectableItemsView.SelectedItemProperty, new Binding ("Model.SelectedPinOrCrKey"));
            PinAndCrKeyCollectionView.SelectionChanged += SelectedPinOrCrKey_Changed;
            listStack.Children.Add (PinAndCrKeyCollectionView);
            listScroll.Content = listStack;
            mainGrid.Add (listScroll, 0, 0);

            mainGrid.Add (new BoxView { WidthRequest = 1, HorizontalOptions = LayoutOptions.Fill }, 1, 0);

            // Details of the selected PIN
            var pinScroll = new ScrollView { Orientation = ScrollOrientation.Both };
            // The PIN panel and the key panel share column 2 of the main grid; each is shown only
            // while its selected item is non-null, so the model is expected to keep at most one of
            // SelectedPin and SelectedCrKey set.
            pinScroll.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.SelectedPin", converter: isNotNullConverter));
            var pinGrid = AutoGrid (3, 0);

            var pinHeader = TextLabel (new Binding ("Model.SelectedPin.Name"));
            pinHeader.Style = StyleOf ("HeaderLabel");
            pinGrid.Add (pinHeader, 0, 0);

            var pinButtons = AutoGrid (0, 5);
            pinButtons.ColumnSpacing = 6;
            pinButtons.Margin = new Thickness (0, 12, 0, 0);
            pinButtons.Add (ActionButton ("Model.IsEnabledPinEnter", "EnterPin", ButtonPinEnter_Clicked), 0, 0);
            pinButtons.Add (ActionButton ("Model.IsEnabledPinChange", "ChangePin", ButtonPinChange_Clicked), 1, 0);
            pinButtons.Add (ActionButton ("Model.IsEnabledResetCount", "ResetRetryCounter", ButtonResetCount_Clicked), 2, 0);
            var pinInitButton = ActionButton ("Model.IsEnabledPinInit", "InitializePin", ButtonPinInit_Clicked);
            // The init button can be hidden on its own while its column stays in place, so the
            // picker keeps column 4.
            pinInitButton.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.IsVisiblePinInit"));
            pinButtons.Add (pinInitButton, 3, 0);

            PinUnlockPicker = new Picker ();
            // The same flag drives both visibility and enablement, so the picker is never shown in
            // a disabled state.
            PinUnlockPicker.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.IsEnabledPinUnlock"));
            PinUnlockPicker.SetBinding (VisualElement.IsEnabledProperty, new Binding ("Model.IsEnabledPinUnlock"));
            PinUnlockPicker.SelectedIndexChanged += PickerPinUnlock_Changed;
            // On iOS the picker reports a new selection only when the user finishes with it, not
            // while scrolling, so the model's SelectedPin changes once per choice.
            PinUnlockPicker.SetValue (Microsoft.Maui.Controls.PlatformConfiguration.iOSSpecific.Picker.UpdateModeProperty,
                Microsoft.Maui.Controls.PlatformConfiguration.iOSSpecific.UpdateMode.WhenFinished);
            pinButtons.Add (PinUnlockPicker, 4, 0);
            pinGrid.Add (pinButtons, 0, 1);

            var pinInfo = AutoGrid (8, 2);
            pinInfo.RowSpacing = 3;
            pinInfo.ColumnSpacing = 6;
            pinInfo.Add (TextLabel (Translate ("Name_Label")), 0, 0);
            pinInfo.Add (TextLabel (new Binding ("Model.SelectedPin.Name")), 1, 0);
            pinInfo.Add (TextLabel (Translate ("ApplicationID_Label")), 0, 1);
            // The global label and the AID label sit in the same cell with opposite visibility
            // bindings on GlobalPin, so exactly one of them is shown.
            var globalPinLabel = TextLabel (Translate ("GlobalPin"));
            globalPinLabel.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.SelectedPin.GlobalPin"));
            pinInfo.Add (globalPinLabel, 1, 1);
            var pinAidLabel = TextLabel (new Binding ("Model.SelectedPin.AID"));
            pinAidLabel.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.SelectedPin.GlobalPin", converter: invertedBoolConverter));
            pinInfo.Add (pinAidLabel, 1, 1);
            pinInfo.Add (TextLabel (Translate ("PinID_Label")), 0, 2);
            pinInfo.Add (TextLabel (new Binding ("Model.SelectedPin.ID")), 1, 2);
            pinInfo.Add (TextLabel (Translate ("ResetPin_Label")), 0, 3);
            pinInfo.Add (TextLabel (new Binding ("Model.SelectedPin.ResetbyName")), 1, 3);
            pinInfo.Add (TextLabel (Translate ("ResetKey_Label")), 0, 4);
            pinInfo.Add (TextLabel (new Binding ("Model.SelectedPin.ResetbyCRName")), 1, 4);
            pinInfo.Add (TextLabel (Translate ("MinLength_Label")), 0, 5);
            pinInfo.Add (TextLabel (new Binding ("Model.SelectedPin.MinLen")), 1, 5);
            pinInfo.Add (TextLabel (Translate ("MaxLength_Label")), 0, 6);
            pinInfo.Add (TextLabel (new Binding ("Model.SelectedPin.MaxLen")), 1, 6);
            pinInfo.Add (TextLabel (Translate ("RetryCounter_Label")), 0, 7);
            // The retry count comes from Model.PinStatus rather than from the selected PIN, so it
            // shows whatever status the model last loaded.
            pinInfo.Add (TextLabel (new Binding ("Model.PinStatus.RetryCount")), 1, 7);

            var pinDetails = AutoGrid (1, 1);
            pinDetails.Margin = new Thickness (0, 12, 0, 0);
            pinDetails.Add (new Border { Style = StyleOf ("ContentView"), Content = pinInfo }, 0, 0);
            pinGrid.Add (pinDetails, 0, 2);
            pinScroll.Content = pinGrid;
            mainGrid.Add (pinScroll, 2, 0);

            // Details of the selected cryptographic key
            var keyScroll = new ScrollView { Orientation = ScrollOrientation.Both };
            keyScroll.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.SelectedCrKey", converter: isNotNullConverter));
            var keyGrid = AutoGrid (3, 0);
            keyGrid.RowSpacing = 3;

            var keyHeader = TextLabel (new Binding ("Model.SelectedCrKey.Name"));
            keyHeader.Style = StyleOf ("HeaderLabel");
            keyGrid.Add (keyHeader, 0, 0);

            var keyButtons = AutoGrid (0, 2);
            keyButtons.ColumnSpacing = 6;
            keyButtons.Margin = new Thickness (0, 12, 0, 0);
            keyButtons.Add (ActionButton ("Model.IsEnabledCrKeyEnter", "EnterKey", ButtonCrKeyEnter_Clicked), 0, 0);
            keyButtons.Add (ActionButton ("Model.IsEnabledCrKeyChange", "ChangeKey", ButtonCrKeyChange_Clicked), 1, 0);
            keyGrid.Add (keyButtons, 0, 1);

            var keyInfo = AutoGrid (7, 2);
            keyInfo.RowSpacing = 3;
            keyInfo.ColumnSpacing = 6;
            keyInfo.Add (TextLabel (Translate ("Name_Label")), 0, 0);
            keyInfo.Add (TextLabel (new Binding ("Model.SelectedCrKey.Name")), 1, 0);
            keyInfo.Add (TextLabel (Translate ("ApplicationID_Label")), 0, 1);
            // Same pairing as for PINs: GlobalKey picks which of the two labels in this cell is
            // visible.
            var globalKeyLabel = TextLabel (Translate ("GlobalKey"));
            globalKeyLabel.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.SelectedCrKey.GlobalKey"));
            keyInfo.Add (globalKeyLabel, 1, 1);
            var keyAidLabel = TextLabel (new Binding ("Model.SelectedCrKey.AID"));
            keyAidLabel.SetBinding (VisualElement.IsVisibleProperty, new Binding ("Model.SelectedCrKey.GlobalKey", converter: invertedBoolConverter));
            keyInfo.Add (keyAidLabel, 1, 1);
            keyInfo.Add (TextLabel (Translate ("KeyID_Label")), 0, 2);
            keyInfo.Add (TextLabel (new Binding ("Model.SelectedCrKey.ID")), 1, 2);
            keyInfo.Add (TextLabel (Translate ("KeyDFile_Label")), 0, 3);
            // F0 prints the number with no decimals after the literal "0x" prefix; it is not a
            // hexadecimal format, so 32 is shown as "0x32".
            keyInfo.Add (TextLabel (new Binding ("Model.SelectedCrKey.KeyDFile", stringFormat: "0x{0:F0}")), 1, 3);
            keyInfo.Add (TextLabel (Translate ("KeyFile_Label")), 0, 4);
            keyInfo.Add (TextLabel (new Binding ("Model.SelectedCrKey.KeyFile", stringFormat: "0x{0:F0}")), 1, 4);
            keyInfo.Add (TextLabel (Translate ("KeyLength_Label")), 0, 5);
            keyInfo.Add (TextLabel (new Binding ("Model.SelectedCrKey.Keylen")), 1, 5);

            var keyDetails = AutoGrid (1, 1);
            keyDetails.Margin = new Thickness (0, 12, 0, 0);
            keyDetails.Add (new Border { Style = StyleOf ("ContentView"), Content = keyInfo }, 0, 0);
            keyGrid.Add (keyDetails, 0, 2);
            keyScroll.Content = keyGrid;
            // Added to the same cell as the PIN panel; visibility bindings, not layout, decide
            // which of the two is seen.
            mainGrid.Add (keyScroll, 2, 0);

            Content = mainGrid;
        }

        private void SelectedPinOrCrKey_Changed(object? sender, SelectionChangedEventArgs e)
        {
            // Only the first selected item is used; SelectionMode is Single, so at most one item
            // arrives. An empty selection matches neither branch and leaves the model unchanged.
            if (e.CurrentSelection.FirstOrDefault () is Model.PinContainer pin)
            {
                // SelectedPin is assigned from the list only when more than one PIN is listed;
                // with a single PIN the picker's SelectedIndexChanged handler below is the path
                // that sets it.
                if (((Model.PinHandling) Model).PinAndCrKeyInfos.OfType<Model.PinContainer>().Count () > 1)
                    ((Model.PinHandling) Model).SelectedPin = pin;

                // The picker always holds just the selected PIN, so index 0 is its only valid
                // index and setting it raises PickerPinUnlock_Changed with that PIN.
                PinUnlockPicker.ItemsSource = new Model.PinContainer [] { pin };
                PinUnlockPicker.SelectedIndex = 0;
                PinUnlockPicker.IsVisibleToUser ();
            }
            else if (e.CurrentSelection.FirstOrDefault () is Model.CryptographicKeyInfo crKey)
                ((Model.PinHandling) Model).SelectedCrKey = crKey;
        }

        /// <summary>
        /// Runs after every SelectedIndex change, including the one set in
        /// SelectedPinOrCrKey_Changed. SelectedItem is null when the index is -1, and that null is
        /// passed to the model.
        /// </summary>
        private void PickerPinUnlock_Changed(object? sender, EventArgs e)
        {
			((Model.PinHandling) Model).SelectedPin = (Model.PinContainer) (sender as Picker).SelectedItem;
        }

        /// <summary>
        /// The button handlers pass each action straight to the model; the model decides which PIN
        /// or key it applies to.
        /// </summary>
        private void ButtonPinEnter_Clicked(object? sender, EventArgs e)
        {
			((Model.PinHandling) Model).VerifyPin_Clicked ();
        }

        private void ButtonPinChange_Clicked(object? sender, EventArgs e)
        {
			((Model.PinHandling) Model).ChangePin_Clicked ();
        }

        private void ButtonResetCount_Clicked(object? sender, EventArgs e)
        {
			((Model.PinHandling) Model).ResetRetryCounter_Clicked ();
        }

        private void ButtonPinInit_Clicked(object? sender, EventArgs e)
        {
			((Model.PinHandling) Model).InitPin_Clicked ();
        }

        private void ButtonCrKeyEnter_Clicked(object? sender, EventArgs e)
        {
			((Model.PinHandling) Model).VerifyCrKey_Clicked ();
        }

        private void ButtonCrKeyChange_Clicked(object? sender, EventArgs e)
        {
			((Model.PinHandling) Model).ChangeCrKey_Clicked ();
        }
    }
}
