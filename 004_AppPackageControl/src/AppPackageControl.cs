/*
 * Backs a templated WPF tile for one app package. Dependency properties carry the package, its
 * parent product, install permission, state, display type and a keyed command table into the
 * template. Computed properties expose link flags and typed commands for the template's bindings.
 * When the template is applied, the root grid named in it is stored and the current display type
 * is applied as a visual state, and later changes to CurrentDisplayType switch the state again.
 * Changes to ParentProduct or CommandDictionary raise a blanket PropertyChanged so that bindings
 * re-read the computed properties.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using HexagonUpdater.Models;
using Cannoli.v5_0.Interfaces.Commands;
using Cannoli.v5_0.Commands;
using HexagonUpdater.Models.Annotations;

namespace AppPackageControl
{
    public class AppPackageControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Set only in OnApplyTemplate, and stays null until a template holding an element named
        /// AppPackage is applied; ChangeDisplayType does nothing while it is null.
        /// </summary>
        private                                                   Grid   _layoutRoot;
        /// <summary>
        /// Changes here and to CommandDictionary run DerivedChanged, because the link flags and
        /// command properties below are computed from these two values and raise no change notice
        /// of their own.
        /// </summary>
        public static readonly DependencyProperty                ParentProductProperty = DependencyProperty.Register("ParentProduct"     , typeof(ProductRemote), typeof(AppPackageControl), new UIPropertyMetadata(null, DerivedChanged));
        public static readonly DependencyProperty                    AppPackageProperty = DependencyProperty.Register("AppPackage"       , typeof(AppPackage)   , typeof(AppPackageControl), new UIPropertyMetadata(null));
        public static readonly DependencyProperty                   AllowInstallsProperty = DependencyProperty.Register("AllowInstalls"     , typeof(bool)         , typeof(AppPackageControl), new UIPropertyMetadata(false));
        public static readonly DependencyProperty                          StateProperty = DependencyProperty.Register("State"              , typeof(ProductStates), typeof(AppPackageControl), new UIPropertyMetadata(default(ProductStates)));
        /// <summary>
        /// Only a change callback is given, so the default is null; every change, including the
        /// first binding, goes through DisplayTypeChanged to switch the visual state.
        /// </summary>
        public static readonly DependencyProperty             CurrentDisplayTypeProperty = DependencyProperty.Register("CurrentDisplayType" , typeof(string)       , typeof(AppPackageControl), new UIPropertyMetadata(DisplayTypeChanged));
        public static readonly DependencyProperty                    ProductNameProperty = DependencyProperty.Register("ProductName"        , typeof(string)       , typeof(AppPackageControl), new UIPropertyMetadata(null));
        public static readonly DependencyProperty                CommandDictionaryProperty = DependencyProperty.Register("CommandDictionary"    , typeof(Dictionary<string,IRelayCommand>), typeof(AppPackageControl), new UIPropertyMetadata(null, DerivedChanged));

        /// <summary>
        /// A missing ReleaseNotes gives null through the null-conditional, and comparing with true
        /// turns that into false. The raw value is tested here, while the click handler tests the
        /// de-tokenized one. AppPackage itself is dereferenced directly, so it has to be set before
        /// a binding reads this.
        /// </summary>
        public bool IsWhatsNewVisible => AppPackage.ReleaseNotes?.IsUrl() == true;
        public bool IsForumsVisible   => ParentProduct.ForumUrl   ?.IsUrl() == true;
        public bool IsIdeaCenterVisible => ParentProduct.IdeaCenterUrl?.IsUrl() == true;
        public string ForumsUrl { get; set; }

        /// <summary>
        /// True for any value other than "Parent", including null.
        /// </summary>
        public bool AllowStateSwitching => CurrentDisplayType != "Parent";

        [System.ComponentModel.Category("AppPackage")]
        public ProductRemote ParentProduct
        {
            get { return (ProductRemote)GetValue(ParentProductProperty); }
            set { SetValue(ParentProductProperty, value); }
        }

        [System.ComponentModel.Category("AppPackage")]
        public AppPackage AppPackage
        {
            get { return (AppPackage)GetValue(AppPackageProperty); }
            set { SetValue(AppPackageProperty, value); }
        }

        [System.ComponentModel.Category("AppPackage")]
        public bool AllowInstalls
        {
            get { return (bool)GetValue(AllowInstallsProperty); }
            set { SetValue(AllowInstallsProperty, value); }
        }

        [System.ComponentModel.Category("AppPackage")]
        public ProductStates State
        {
            get { return (ProductStates)GetValue(StateProperty); }
            set { SetValue(StateProperty, value); }
        }

        [System.ComponentModel.Category("AppPackage")]
        public string CurrentDisplayType
        {
            get { return (string)GetValue(CurrentDisplayTypeProperty); }
            set { SetValue(CurrentDisplayTypeProperty, value); }
        }

        [System.ComponentModel.Category("AppPackage")]
        public string ProductName
        {
            get { return (string)GetValue(ProductNameProperty); }
            set { SetValue(ProductNameProperty, value); }
        }

        [System.ComponentModel.Category("AppPackage")]
        public Dictionary<string, IRelayCommand> CommandDictionary
        {
            get                  { return (Dictionary<string, IRelayCommand>)GetValue(CommandDictionaryProperty); }
            set                  { SetValue(CommandDictionaryProperty, value); }
        }

        /// <summary>
        /// Each command property looks up a fixed key, so CommandDictionary must be set and hold
        /// that key when the getter runs, or the dictionary indexer throws. An entry of a different
        /// command type comes back as null through the as cast.
        /// </summary>
        public RelayCommand<ProductRemote>    OtherVersionsCommand      => CommandDictionary["ShowOtherVersions"]            as RelayCommand<ProductRemote>;
        public RelayCommand<object[]>         VersionInfoCommand        => CommandDictionary["VersionInfo"]                  as RelayCommand<object[]>;
        public RelayCommand<AppPackage>       InstallUpdateCommand      => CommandDictionary["InstallUpdate"]                as RelayCommand<AppPackage>;
        public RelayCommand<AppPackage>       OpenCommand               => CommandDictionary["Open"]                         as RelayCommand<AppPackage>;
        public RelayCommand<AppPackage>       EditCommand               => CommandDictionary["EditPackage"]                  as RelayCommand<AppPackage>;
        public RelayCommand<AppPackage>       CancelUpdateCommand       => CommandDictionary["CancelUpdate"]                 as RelayCommand<AppPackage>;
        public RelayCommand<AppPackage>       DownloadUpdateCommand     => CommandDictionary["DownloadUpdate"]               as RelayCommand<AppPackage>;
        public RelayCommand<AppPackage>       UninstallPackageCommand   => CommandDictionary["UninstallPackage"]             as RelayCommand<AppPackage>;
        public RelayCommand<AppPackage>       SaveUpdateToCommand       => CommandDictionary["SaveUpdateTo"]                 as RelayCommand<AppPackage>;
        public RelayCommand<AppPackage>       ToggleSubscriptionCommand => CommandDictionary["ToggleSubscription"]           as RelayCommand<AppPackage>;
        public RelayCommand<AppPackage>       ShowAssociatedDownloadsCommand => CommandDictionary["ShowAssociatedDownloadsCommand"] as RelayCommand<AppPackage>;

        static AppPackageControl()
        {
            // Makes the control take its default style, and with it its template, from the theme
            // resource keyed by this type.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(AppPackageControl), new FrameworkPropertyMetadata(typeof(AppPackageControl)));
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            try
            {
                // A named element that is not a Grid makes this cast throw; the catch below writes
                // the exception to the console and leaves _layoutRoot unset.
                _layoutRoot = (Grid)Template.FindName("AppPackage", this);

                if (_layoutRoot != null)
                {
                    // Applies the display type once the template exists, because a
                    // CurrentDisplayType set before this point was skipped while _layoutRoot was
                    // null.
                    ChangeDisplayType();
                }
            }
            catch (System.Exception e)
            {
                Console.WriteLine(e);
            }
        }

        [UsedImplicitly]
        public void OnWhatsNewClicked()
        {
            // De-tokenizes the release-notes value and passes it to Process.Start only when it
            // passes IsUrl; a null result is skipped through the null-conditional.
            string url = AppPackage.ReleaseNotes.DeTokenize();
            if (url?.IsUrl() == true) Process.Start(url);
        }

        [UsedImplicitly]
        public void OnLearnMoreClicked()
        {
            // Same pattern for the product's learn-more link, which has no matching visibility
            // flag above.
            string url = ParentProduct.LearnMoreUrl.DeTokenize();
            if (url?.IsUrl() == true) Process.Start(url);
        }

        public void OnForumsClicked()
        {
            string url = ParentProduct.ForumUrl.DeTokenize();
            if (url?.IsUrl() == true) Process.Start(url);
        }

        public void OnIdeaCenterClicked()
        {
            string url = ParentProduct.IdeaCenterUrl.DeTokenize();
            if (url?.IsUrl() == true) Process.Start(url);
        }

        /// <summary>
        /// Raised only by DerivedChanged, and always with an empty property name.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The commands and link flags are read from these two, which the tile's bindings often
        /// receive after the template has read them; the template reads them all again.
        /// </summary>
        private static void DerivedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var control = d as AppPackageControl;

            // An empty property name tells WPF bindings that every property on the control may
            // have changed, so all computed flags and commands are read again in one pass.
            control?.PropertyChanged?.Invoke(control, new PropertyChangedEventArgs(string.Empty));
        }

        private static void DisplayTypeChanged(System.Windows.DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var control = d as AppPackageControl;

            control?.ChangeDisplayType();
        }

        private void ChangeDisplayType()
        {
            // Returns early before the template is applied or while no display type is set. The
            // value is used directly as a state name: for example, "Parent" goes to a state named
            // Parent on the root grid.
            if (_layoutRoot == null || CurrentDisplayType == null) return;

            // GoToElementState looks up states declared on _layoutRoot itself and plays their
            // transitions; it returns false and changes nothing when no state has that name.
            VisualStateManager.GoToElementState(_layoutRoot, CurrentDisplayType, true);
        }
    }
}
