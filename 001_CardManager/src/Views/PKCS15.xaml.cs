using CardManager.ViewModels;
using CardManager.Views.Popups;
using CommunityToolkit.Maui.Views;
using libSmartCard;
using System.Security.Cryptography.X509Certificates;
using UraniumUI.Material.Controls;
using CardManager.Classes;

namespace CardManager.Views;

public partial class PKCS15 : BasePage
{
    ///////////////////////////
    // CONSTRUCTOR AND BASICS
    ///////////////////////////
    public PKCS15ViewModel Model { get; set; }

    public PKCS15()
    {
        try
        {
            // InitializeComponent has to come first so that the named controls and the activity
            // indicator exist before layout and loading use them.
            InitializeComponent();

            // Always begin with Base Layout Loading process.
            LoadBaseLayout(Content);

            Init();

            // The page binds to itself, so XAML paths start at Model (e.g. Model.Submenu), and
            // Init must already have created Model by this point.
            BindingContext = this;

            Load();
        }
        catch
        {
            // Any failure while building the page sends the user back to the main page instead of
            // leaving a half-built page open. Navigation needs the shell, so it is skipped when
            // the shell does not exist yet.
            if (AppShell.Instance != null) MauiProgram.ShellNavigationTo("MainPage");
        }
    }

    protected void Init()
    {
        Model = new PKCS15ViewModel()
        {
            GlobalIni = this.GlobalIni,
        };

        // Signature cards of this kind keep the PIN for these operations under id 3; every other
        // card uses id 0. PinEntered relies on this value.
        if (GlobalIni.MyCard != null && GlobalIni.MyCard.IsSignatureCard2)
        {
            Model.PinID = 3;
        }
        else
        {
            Model.PinID = 0;
        }

        Model.MyCertMan = new CardManager.Classes.CertificateManager(GlobalIni.MyCard);
        Model.MyCache = new browserCache();
    }

    protected void Load()
    {
        PageActivityIndicator.On();

        Task.Run(() =>
        {
            try
            {
                // Load page data here...
                Model.ReadConfig();
            }
            catch (Exception exc)
            {
                Application.Current.Dispatcher.Dispatch(() => NotificationView.Show(new Notification(exc.Message, true, NotificationType.Fail)));
            }
            finally
            {
                // Everything after the background read touches controls, so it is marshalled back
                // to the UI thread. It sits in finally so the activity indicator is switched off
                // and AfterLoad runs even when ReadConfig throws.
                Application.Current.Dispatcher.Dispatch(() =>
                {
                    AfterLoad();
                    PageActivityIndicator.Off();
                });
            }
        });
    }

    protected void AfterLoad()
    {
        // DF15init and IsInstalled run on the UI thread after ReadConfig has finished, because a
        // missing application switches the page to the install view.
        Model.DF15init();
        if (!Model.IsInstalled())
        {
            ShowPKCS15Install();
        }
    }

    /// <summary>
    /// This function control the changed values in the submenu
    /// </summary>
    private void Submenu_Changed(object sender, SelectionChangedEventArgs e)
    {
        // Each case is a file id inside the PKCS#15 directory. The list is filled first, because
        // the Show method binds the grid to whatever the list holds at that moment.
        switch (Model.SelectedSubmenu.Sd)
        {
            case "4401":
                //main/df-pkcs15/pkcs15-prkd
                Model.ListPKCS15Keys(Model.SelectedSubmenu.Sd);
                ShowPKCS15Keys();
                break;
            case "4402":
                //main/df-pkcs15/pkcs15-cd
                Model.ListPKCS15Certificates(Model.SelectedSubmenu.Sd);
                ShowPKCS15Certificates();
                break;
            case "4404":
                //main/df-pkcs15/pkcs15-auth
                Model.ListPKCS15Pins(Model.SelectedSubmenu.Sd);
                ShowPKCS15Pins();
                break;
            // Both ids are token info files and share one view.
            case "5031":
            case "5032":
                //main/df-pkcs15/pkcs15-tokeninfo
                Model.ListPKCS15TokenInfo(Model.SelectedSubmenu.Sd);
                ShowPKCS15TokenInfo();
                break;
            // Nothing is shown for this file yet, so the previous content stays on screen.
            case "5345":
                //main/df-pkcs15/pkcs15-dodf
                break;
        }
    }

    /// <summary>
    /// Install PKCS15 card application
    /// </summary>
    private void ShowPKCS15Install()
    {
        ContentStackLayout.Clear();
        // The old grid is replaced with an empty label so that stale data from a previous view
        // never stays visible.
        ContentScrollView.Content = new Label();

        // Create is offered only on cards that are not TCOS4. A TCOS4 card without the application
        // gets an empty page.
        if (!GlobalIni.MyCard.IsTCOS4Card)
        {
            var grid = new Grid();
            grid.AddRowDefinition(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
            grid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Auto) });
            grid.ColumnSpacing = 6;

            var installPKCS15Button = new Button()
            {
                Text = LocalizationResourceManager.Instance["CreatePKCS15"].ToString()
            };
            Grid.SetRow(installPKCS15Button, 0);
            Grid.SetColumn(installPKCS15Button, 0);
            installPKCS15Button.Clicked += ButtonCreate_Clicked;
            grid.Add(installPKCS15Button);

            var scroll = new ScrollView()
            {
                Orientation = ScrollOrientation.Horizontal,
                Content = grid,
            };
            ContentStackLayout.Add(scroll);
        }
    }

    private async void ButtonCreate_Clicked(object sender, EventArgs e)
    {
        if (await PinEntered())
        {
            if (Model.InstallApp())
            {
                var notification = new Notification(LocalizationResourceManager.Instance["CreatePKCS15Success_Message"].ToString(), true, NotificationType.Success);
                NotificationView.Show(notification);
            }
            else
            {
                var notification = new Notification(LocalizationResourceManager.Instance["CreatePKCS15Fail_Message"].ToString(), true, NotificationType.Fail);
                NotificationView.Show(notification);
            }
            // The card state is read again whatever InstallApp returned, so the page shows what is
            // really on the card instead of what the operation reported.
            Model.ReadConfig();
            Model.DF15init();
            if (!Model.IsInstalled())
            {
                ShowPKCS15Install();
            }
            else
            {
                // After a change the page opens the token info file, which is where the refresh
                // and delete buttons live.
                Model.ListPKCS15TokenInfo("5032");
                ShowPKCS15TokenInfo();
            }
        }
    }

    /// <summary>
    /// Show PKCS15 card application keys
    /// </summary>
    /// <returns></returns>
    private void ShowPKCS15Keys()
    {
        ContentStackLayout.Clear();
        ContentScrollView.Content = new Label();

        Application.Current.Resources.TryGetValue("HeaderLabel", out var headerLabelStyle);
        var headerLabel = new Label()
        {
            Text = Model.SelectedSubmenu.Name,
            Style = headerLabelStyle as Style,
        };
        ContentStackLayout.Add(headerLabel);

        Application.Current.Resources.TryGetValue("DataGrid", out var dataGridStyle);
        var listView = new DataGrid()
        {
            Style = dataGridStyle as Style,
            ItemsSource = Model.PKCS15KeyListItems,
        };

        listView.Columns.Add(new DataGridColumn
        {
            Title = "",
            CellItemTemplate = new DataTemplate(() =>
            {
                Application.Current.Resources.TryGetValue("IconLabel", out var iconLabel);
                var label = new Label
                {
                    Style = iconLabel as Style,
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center,
                };
                label.SetBinding(Label.TextProperty, "Icon");
                return label;
            })
        });

        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Label"].ToString(),
            ValueBinding = new Binding("Label"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Flags"].ToString(),
            ValueBinding = new Binding("Flags"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["AuthenticationID"].ToString(),
            ValueBinding = new Binding("AuthId"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["ID"].ToString(),
            ValueBinding = new Binding("KeyId"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Usage"].ToString(),
            ValueBinding = new Binding("Usage"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["IDType"].ToString(),
            ValueBinding = new Binding("IdType"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["IDValue"].ToString(),
            ValueBinding = new Binding("IdValue"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Path"].ToString(),
            ValueBinding = new Binding("Path"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Length"].ToString(),
            ValueBinding = new Binding("Length"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["TCOSID"].ToString(),
            ValueBinding = new Binding("TCOSId"),
        });

        ContentScrollView.Content = listView;

        return;
    }

    /// <summary>
    /// Show PKCS15 card application certificates
    /// </summary>
    /// <returns></returns>
    private void ShowPKCS15Certificates()
    {
        ContentStackLayout.Clear();
        ContentScrollView.Content = new Label();

        Application.Current.Resources.TryGetValue("HeaderLabel", out var headerLabelStyle);
        var headerLabel = new Label()
        {
            Text = Model.SelectedSubmenu.Name,
            Style = headerLabelStyle as Style,
        };
        ContentStackLayout.Add(headerLabel);

        Application.Current.Resources.TryGetValue("DataGrid", out var dataGridStyle);
        var listView = new DataGrid()
        {
            Style = dataGridStyle as Style,
            ItemsSource = Model.PKCS15CertificateListItems,
        };

        listView.Columns.Add(new DataGridColumn
        {

            Title = "",
            CellItemTemplate = new DataTemplate(() =>
            {
                Application.Current.Resources.TryGetValue("IconLabel", out var iconLabel);
                var label = new Label
                {
                    Style = iconLabel as Style,
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center,
                };
                label.SetBinding(Label.TextProperty, "Icon");
                return label;
            })
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Label"].ToString(),
            ValueBinding = new Binding("Label"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Flags"].ToString(),
            ValueBinding = new Binding("Flags"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["ID"].ToString(),
            ValueBinding = new Binding("Id"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Path"].ToString(),
            ValueBinding = new Binding("Path"),
        });
        // The button in each row takes its row item as BindingContext, which ShowCert_Clicked
        // reads to find the certificate.
        listView.Columns.Add(new DataGridColumn
        {
            Title = "",
            CellItemTemplate = new DataTemplate(() =>
            {
                Application.Current.Resources.TryGetValue("IconButton", out var iconButton);
                var button = new Button()
                {
                    Style = iconButton as Style,
                    VerticalOptions = LayoutOptions.Center,
                    HorizontalOptions = LayoutOptions.Center,
                    Text = "\xf06e",
                };
                button.Clicked += ShowCert_Clicked;
                return button;
            })
        });

        ContentScrollView.Content = listView;

        return;
    }

    private void ShowCert_Clicked(object sender, EventArgs e)
    {
        // The Tag of the row holds the certificate's path. The cast throws if this handler is ever
        // attached to a button whose context is a different item type.
        string Id = ((PKCS15ViewModel.PKCS15CertificateListItem)((sender as Button).BindingContext)).Tag;
        // The MF's 3F00 in front of the path is dropped, in either letter case.
        if (Id.StartsWith("3F00", StringComparison.OrdinalIgnoreCase)) Id = Id.Substring(4);
        try
        {
            // An exception while reading the card is turned into the error notification.
            X509Certificate2 cert = Model.MyCertMan.LoadCert(Id);
            if (cert != null)
            {
                // The native certificate dialog is used only on Windows. Every other platform gets
                // the app's own popup.
                if (Util.IsWindows())
                {
#if WINDOWS
                    X509Certificate2UI.DisplayCertificate(cert);
#endif
                }
                else
                {
                    CertPopup popup = new CertPopup(new CardManager.Classes.CertInfo(cert));
                    this.ShowPopup(popup);
                }
            }
        }
        catch (Exception)
        {
            var notification = new Notification(LocalizationResourceManager.Instance["UnknownError_Message"].ToString(), true, NotificationType.Fail);
            NotificationView.Show(notification);
        }
    }

    /// <summary>
    /// Show PKCS15 card application Pins (Authentication Card IDs)
    /// </summary>
    private void ShowPKCS15Pins()
    {
        ContentStackLayout.Clear();
        ContentScrollView.Content = new Label();

        Application.Current.Resources.TryGetValue("HeaderLabel", out var headerLabelStyle);
        var headerLabel = new Label()
        {
            Text = Model.SelectedSubmenu.Name,
            Style = headerLabelStyle as Style,
        };
        ContentStackLayout.Add(headerLabel);

        Application.Current.Resources.TryGetValue("DataGrid", out var dataGridStyle);
        var listView = new DataGrid()
        {
            Style = dataGridStyle as Style,
            ItemsSource = Model.PKCS15PinListItems,
        };

        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Label"].ToString(),
            ValueBinding = new Binding("Label"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Flags"].ToString(),
            ValueBinding = new Binding("Flags"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["ID"].ToString(),
            ValueBinding = new Binding("Id"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["PinFlags"].ToString(),
            ValueBinding = new Binding("PinFlags"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["PinType"].ToString(),
            ValueBinding = new Binding("PinType"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["MinLength"].ToString(),
            ValueBinding = new Binding("MinLength"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["MaxLength"].ToString(),
            ValueBinding = new Binding("MaxLength"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["TCOSPinReference"].ToString(),
            ValueBinding = new Binding("TCOSPinRef"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["RetryCounter"].ToString(),
            ValueBinding = new Binding("RetryCount"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Found"].ToString(),
            ValueBinding = new Binding("Found"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Locked"].ToString(),
            ValueBinding = new Binding("Locked"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["NullPin"].ToString(),
            ValueBinding = new Binding("NullPin"),
        });
        ContentScrollView.Content = listView;

        return;
    }

    /// <summary>
    /// Show PKCS15 card application parameters
    /// </summary>
    /// <returns></returns>
    private void ShowPKCS15TokenInfo()
    {
        ContentStackLayout.Clear();
        ContentScrollView.Content = new Label();

        Application.Current.Resources.TryGetValue("HeaderLabel", out var headerLabelStyle);
        var headerLabel = new Label()
        {
            Text = Model.SelectedSubmenu.Name,
            Style = headerLabelStyle as Style,
        };
        ContentStackLayout.Add(headerLabel);

        // Refresh and delete are hidden on TCOS4 cards, the same rule that hides create.
        if (!GlobalIni.MyCard.IsTCOS4Card)
        {
            var grid = new Grid();
            grid.AddRowDefinition(new RowDefinition { Height = new GridLength(1, GridUnitType.Auto) });
            grid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Auto) });
            grid.AddColumnDefinition(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Auto) });
            grid.ColumnSpacing = 6;

            var refreshPKCS15Button = new Button()
            {
                Text = LocalizationResourceManager.Instance["RefreshPKCS15"].ToString()
            };
            Grid.SetRow(refreshPKCS15Button, 0);
            Grid.SetColumn(refreshPKCS15Button, 0);
            refreshPKCS15Button.Clicked += ButtonRefresh_Clicked;
            grid.Add(refreshPKCS15Button);

            var deletePKCS15Button = new Button()
            {
                Text = LocalizationResourceManager.Instance["DeletePKCS15"].ToString()
            };
            Grid.SetRow(deletePKCS15Button, 0);
            Grid.SetColumn(deletePKCS15Button, 1);
            deletePKCS15Button.Clicked += ButtonDelete_Clicked;
            grid.Add(deletePKCS15Button);

            var scroll = new ScrollView()
            {
                Orientation = ScrollOrientation.Horizontal,
                Content = grid,
            };
            ContentStackLayout.Add(scroll);
        }

        Application.Current.Resources.TryGetValue("DataGrid", out var dataGridStyle);
        var listView = new DataGrid()
        {
            Style = dataGridStyle as Style,
            ItemsSource = Model.PKCS15TokenInfoListItems,
        };

        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Version"].ToString(),
            ValueBinding = new Binding("Version"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["SerialNumber"].ToString(),
            ValueBinding = new Binding("SerialNumber"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Manufacturer"].ToString(),
            ValueBinding = new Binding("Manufacturer"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Label"].ToString(),
            ValueBinding = new Binding("Label"),
        });
        listView.Columns.Add(new DataGridColumn
        {
            Title = LocalizationResourceManager.Instance["Flags"].ToString(),
            ValueBinding = new Binding("Flags"),
        });

        ContentScrollView.Content = listView;

        return;
    }

    private async void ButtonRefresh_Clicked(object sender, EventArgs e)
    {
        if (await PinEntered())
        {
            // A refresh is an uninstall followed by an install. If the uninstall fails, the
            // install is not attempted and the same failure message is shown.
            if (Model.UninstallApp())
            {
                if (Model.InstallApp())
                {
                    var notification = new Notification(LocalizationResourceManager.Instance["RefreshPKCS15Success_Message"].ToString(), true, NotificationType.Success);
                    NotificationView.Show(notification);
                }
                else
                {
                    var notification = new Notification(LocalizationResourceManager.Instance["RefreshPKCS15Fail_Message"].ToString(), true, NotificationType.Fail);
                    NotificationView.Show(notification);
                }
            }
            else
            {
                var notification = new Notification(LocalizationResourceManager.Instance["RefreshPKCS15Fail_Message"].ToString(), true, NotificationType.Fail);
                NotificationView.Show(notification);
            }

            // The card is always read again so that a failed half-way refresh, with the
            // application deleted but not rebuilt, lands on the install view.
            Model.ReadConfig();
            Model.DF15init();
            if (!Model.IsInstalled())
            {
                ShowPKCS15Install();
            }
            else
            {
                Model.ListPKCS15TokenInfo("5032");
                ShowPKCS15TokenInfo();
            }
        }
    }

    private async void ButtonDelete_Clicked(object sender, EventArgs e)
    {
        if (await PinEntered())
        {
            if (Model.UninstallApp())
            {
                var notification = new Notification(LocalizationResourceManager.Instance["DeletePKCS15Success_Message"].ToString(), true, NotificationType.Success);
                NotificationView.Show(notification);
            }
            else
            {
                var notification = new Notification(LocalizationResourceManager.Instance["DeletePKCS15Fail_Message"].ToString(), true, NotificationType.Fail);
                NotificationView.Show(notification);
            }

            // Even after a reported failure the card may have changed, so its real state decides
            // which view comes next.
            Model.ReadConfig();
            Model.DF15init();
            if (!Model.IsInstalled())
            {
                ShowPKCS15Install();
            }
            else
            {
                Model.ListPKCS15TokenInfo("5032");
                ShowPKCS15TokenInfo();
            }
        }
    }

    /// <summary>
    /// This function verifies the Pin for operations
    /// </summary>
    private async Task<bool> PinEntered()
    {
        // Verification is skipped when the card is already logged in with the PIN this page needs;
        // only then does the method return true without asking for anything.
        if (Model.PinID != GlobalIni.LoggedInPinID)
        {
            // A PIN still in its null (never set) state cannot be verified, so the user is told to
            // initialise it first and the operation is cancelled.
            if (GlobalIni.MyCard.getPinStatus(Model.PinID).NullPin)
            {
                var notification = new Notification(LocalizationResourceManager.Instance["InitUserPinFirst_Message"].ToString(), true, NotificationType.Warning);
                NotificationView.Show(notification);
                return false;
            }

            // PIN ids are looked up as two-digit strings, e.g. PinID 3 becomes "03".
            libSmartCard.Utility.PinInfo myInfo = GlobalIni.MyGlobals.getPinInfoByPinId(Model.PinID.ToString("00"));

            if (myInfo == null)
            {
                return false;
            }

            // A PIN that is not global lives inside an application, so that application must be
            // selected on the card before verification or the card looks for the PIN in the wrong
            // place.
            if (!myInfo.GlobalPin) GlobalIni.MyCard.SelectApplicationbyAppID(myInfo.AID);

            LoginPinPadPopup popup;
            var loginResponse = false;
            if (GlobalIni.MyVersion.UsePinPad && GlobalIni.MyCard.SupportsVerifyPinPad)
            {
                PinHandlingViewModel login = new PinHandlingViewModel()
                {
                    GlobalIni = this.GlobalIni,
                    SelectedPin = myInfo,
                };

                popup = new LoginPinPadPopup(login);
                this.ShowPopup(popup);
                await Task.Run(async () =>
                {
                    // LoginPinPad runs off the UI thread because it blocks while the user types on
                    // the reader's pin pad. Closing the popup and showing the notification must
                    // then go back through the dispatcher.
                    var popupResponse = popup.LoginPinPad();
                    await Application.Current.Dispatcher.DispatchAsync(() =>
                    {
                        popup.Close();

                        loginResponse = CheckLoginResponse(popupResponse);
                    });
                });

                // loginResponse is written inside the awaited Dispatch callback.
                return loginResponse;
            }
            else
            {
                // For SigG PINs the user is urged to use a pin pad. Choosing Cancel aborts without
                // asking for manual entry.
                if (myInfo.isSigG)
                {
                    //For SigG PIN, check if user wants to use PINPad or Manual Entry
                    if (!await DisplayAlert(myInfo.Name, LocalizationResourceManager.Instance["PinPadRecommended_Message"].ToString(), LocalizationResourceManager.Instance["OK"].ToString(), LocalizationResourceManager.Instance["Cancel"].ToString()))
                    {
                        return false;
                    }
                }

                var pinpopup = new LoginPopup(new PinHandlingViewModel()
                {
                    GlobalIni = this.GlobalIni,
                    SelectedPin = myInfo
                });

                // The popup's result is cast directly to PinPopupReturn. If the popup closes
                // without a result, null is passed on.
                var response = (PinPopupReturn)await this.ShowPopupAsync(pinpopup);

                return CheckLoginResponse(response);
            }
        }

        return true;
    }

    private bool CheckLoginResponse(PinPopupReturn popupResponse)
    {
        var popupNotification = Util.CheckLoginResponse(popupResponse);

        // A null notification means there was nothing to report, and it counts as a failed login.
        if (popupNotification == null)
        {
            return false;
        }
        //Show Error Notification if needed
        this.NotificationView.Show(popupNotification);

        if (popupNotification.Type == NotificationType.Success)
        {
            return true;
        }

        return false;
    }

    protected override void OnAppearing()
    {
        base.OnAppearing();
        // The handler is attached on appearing and removed on disappearing, so a page the user has
        // left stays out of size updates and is not held by the event.
        SizeChanged += OnPageSizeChanged;
    }

    protected override void OnDisappearing()
    {
        base.OnDisappearing();
        SizeChanged -= OnPageSizeChanged;
    }

    private void OnPageSizeChanged(object sender, EventArgs e)
    {
        // SetWidth keeps the activity indicator as wide as the page.
        if(PageActivityIndicator != null)
            PageActivityIndicator.SetWidth(Width);
    }
}
