using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using Cannoli.Services.MessageBox;
using Cannoli.Services.MessageBox.Types;
using Cannoli.UniversalSettings;
using Cannoli.v5_0.Base.ViewModels.Dynamic;
using Cannoli.v5_0.Commands;
using Cannoli.v5_0.Interfaces;
using Cannoli.v5_0.Interfaces.Commands;
using HexagonUpdater.DAL.Services;
using HexagonUpdater.Models;
using Updater.WPF.Core;
using Updater.WPF.Services;
using Updater.WPF.Views.KeysView.Models;
using NLog;
using Updater.WPF.Properties;
using Updater.WPF.Utilities;
using Updater.WPF.Views.MainView;
using Logger = NLog.Logger;

namespace Updater.WPF.Views.KeysView
{
    public class KeysViewModel : ViewModelBase
    {
        private readonly UpdateServiceViewModel _updateService;
        private MainViewModel _mainViewModel;
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        
        // Observable collection containing the list of access keys that are loaded.  This is what the user sees
        public ObservableCollection<KeyDisplay> Keys { get => Get<ObservableCollection<KeyDisplay>>(); set => Set(value); }
        
        // String that is entered when requesting to add a key.  Binds with UI
        public String AddKeyString { get => Get<string>(); set => Set(value); }

        // Str that indicates that message will be displayed upon a [AddKeyString] request
        public String ResultMessage { get => Get<string>(); set => Set(value); }

        // Used to determine if we should encrypt the original key
        public Boolean EncrptKey { get => Get<bool>(); 
            set
            {
                // Settings are stored and saved only when the value actually changes, avoiding a
                // write on every re-assignment.
                if (Set(value))
                {
                    Settings.Set(() => EncrptKey);
                    
                    // A failed save is logged and swallowed so toggling the option never throws
                    // into the binding.
                    try
                    {
                        Settings.Save();
                    }
                    catch (Exception e)
                    {
                        Logger.Error(e, "Could not save settings after setting property");
                    }
                }
            }
        }

        // Boolean used to indicate that we are currently processing the changes (We could be waiting for the WEB INC catalog to be loaded)
        public Boolean IsBusy { get => Get<bool>(); set => Set(value); }

        /// <summary>
        /// Basic command to add a simple key     
        /// </summary> 
        public IRelayCommand<string> AddKeyCommand { get; set; }

        /// <summary>
        /// Used to remove a key from the key collection
        /// </summary> 
        public IRelayCommand<KeyDisplay> RemoveKeyCommand { get; set; }

        /// <summary>
        /// Used to copy a key to the clipboard
        /// </summary>
        public IRelayCommand<String> CopyClipboardCommand { get; set; }

        /// <summary>
        /// We use the **Dependancy Injection** pattern?
        /// </summary>
        public KeysViewModel(IDispatcherHelper i_Dispatcher, UpdateServiceViewModel i_UpdateService,
                             MainViewModel i_MainViewModel)
        {
            _dispatcher = i_Dispatcher;
            this._updateService = i_UpdateService;
            this._mainViewModel = i_MainViewModel;

            this.Keys = new ObservableCollection<KeyDisplay>();
            this.ResultMessage = "";
            
            AddKeyCommand = new RelayCommand<String>(OnAddKey);
            RemoveKeyCommand = new RelayCommand<KeyDisplay>(OnRemoveKey);
            CopyClipboardCommand = new RelayCommand<String>(OnCopyClipboard);

            // Catalog events may arrive off the UI thread, so the busy flag and collection reset
            // are marshalled through the dispatcher.
            _updateService.OnCatalogChanging += (i_Sender) =>
            {
                Dispatcher.Invoke(() =>
                {
                    this.IsBusy = true;
                    // A fresh collection is assigned instead of clearing, so LoadViewModelKeys
                    // appends to an empty list.
                    Keys = new ObservableCollection<KeyDisplay>();
                    Task.Yield();
                });
            };

            // Reloads keys whenever a new catalog is in place; IsBusy is cleared by
            // LoadViewModelKeys in its finally block.
            _updateService.OnCatalogChanged += async (i_Sender) =>
            {
                await LoadViewModelKeys();
            };
        }
        
        /// <summary>
        /// Parameterless constructor for design time; commands and collections stay null here.
        /// </summary>
        public KeysViewModel() { }

        /// <summary>
        /// Used to copy the key text to the clipboard
        /// </summary>
        /// <param name="i_Key"></param>
        private void OnCopyClipboard(string i_Key) => Clipboard.SetText(i_Key);

        /// <summary>
        /// Adds a key to the keyring such we can use the key to access restricted keys
        /// </summary>
        /// <param name="i_Key"> </param>
        private async void OnAddKey(String i_Key)
        {
            MessageBoxService MessageBoxService = new MessageBoxService();
            
            // Check to see if we already have  this key added
            if (AccessKeyLocker.AccessKey.AccessKeys.Any(i_X => i_X.Equals(i_Key, StringComparison.InvariantCultureIgnoreCase)))
            {
                MessageBoxService.ShowError(String.Format(Resources.Settings_KeysView_KeyExists_Message, i_Key));
                return;
            }
            
            // New key added.  Validate that it is valid key by attempting to retrieve.
            if (_updateService.UpdaterDal.GetAccessibleNodes(i_Key).Any() == false &&
                MessageBoxService.ShowYesNo(String.Format(Resources.Settings_KeysView_OnAddKey_Message, i_Key), Resources.Settings_KeysView_OnAddKey_Caption, DialogIcons.Warning) == DialogResults.No)
            {
                return;
            }
                
            // The key is persisted before the reload so LoadViewModelKeys sees it in AccessKeys.
            AccessKeyService.AddEncodedKey(AccessKeyLocker.AccessKey, i_Key);
            AccessKeyService.Save(AccessKeyLocker.AccessKey);
            
            IsBusy = true;
            Keys = new ObservableCollection<KeyDisplay>();
            await LoadViewModelKeys();
            AddKeyString = String.Empty;
            // The main view is refreshed after the reload so it can pick up products the new key
            // unlocks.
            _mainViewModel.OnRefreshCommand();
        }

        /// <summary>
        /// Removes an encoded key from the keyring
        /// </summary>
        /// <param name="i_Key"></param>
        private async void OnRemoveKey(KeyDisplay i_Key)
        {
            // Removes by the KeyDisplay's stored Key string, not its masked Name.
            AccessKeyService.RemoveEncodedKey(AccessKeyLocker.AccessKey, i_Key.Key);
            AccessKeyService.Save(AccessKeyLocker.AccessKey);

            IsBusy = true;
            Keys = new ObservableCollection<KeyDisplay>();
            await LoadViewModelKeys();
        }
        
        /// <summary>
        /// Called when this View is visible to the user.
        /// </summary>
        public override void Load() => EncrptKey = Settings.Get(() => EncrptKey);

        /// <summary>
        /// Called when this View is no longer visible to the user.
        /// </summary>
        public override void UnLoad() { }

        /// <summary>
        /// We create a list of binded **KeyDisplay** from our list of accessible nodes that are accessible with our access key
        /// </summary>
        /// <returns></returns>
        private async Task LoadViewModelKeys()
        {
            // Built off the UI thread, then copied into Keys on the dispatcher, since Keys is
            // bound to the TreeView.
            List<KeyDisplay> keyDisplayDatabank = new List<KeyDisplay>();
            
            try
            {
                await Task.Run(() =>
                {
                    foreach (String key in AccessKeyLocker.AccessKey.AccessKeys)
                    {
                        // With no catalog loaded each key still appears, just with no nodes.
                        IEnumerable<Node> accessibleNodes = null == _updateService.UpdaterDal.CatalogManager.Catalog ? new List<Node>() : _updateService.UpdaterDal.GetAccessibleNodes(key);
                        var keyDisplay = new KeyDisplay { Key = key };

                        foreach (var node in accessibleNodes)
                        {
                            // A node is nested under an already-added child whose node is its
                            // parent; otherwise it becomes a top-level entry. Nodes whose parent
                            // comes later in the sequence therefore stay top-level.
                            var branchedKeyDisplay = keyDisplay.KeyNodes.TraverseKeyChildren(child => child.Node == node._ParentNode).ToList();

                            if (branchedKeyDisplay.Any() == false)
                            {
                                keyDisplay.KeyNodes.Add(new KeyChild { Node =  node });
                            }
                            else
                            {
                                branchedKeyDisplay.First().KeyChildrenNodes?.Add(new KeyChild { Node = node });
                            }
                        }
                        keyDisplayDatabank.Add(keyDisplay);
                    }
                });
         
                // Update our collection
                Dispatcher.Invoke(() =>
                {
                    // The rows replace what Keys holds: a refresh can raise OnCatalogChanged without OnCatalogChanging.
                    Keys.Clear();
                    foreach (var keyDisplay in keyDisplayDatabank)
                    {
                        // Each key gets a single placeholder child (Node null) so the tree shows
                        // an expander; the real nodes sit in Cache and are filled in lazily by
                        // KeyDisplay.IsExpanded.
                        Keys.Add(new KeyDisplay{Key = keyDisplay.Key, Cache = keyDisplay.KeyNodes, KeyNodes = new List<KeyChild>{ new KeyChild { Cache = keyDisplay.KeyNodes } }});
                    }
                });
            }
            catch (Exception e)
            {
                Logger.Error(e, "Unable to show the accessible keys");
            }
            
            finally
            {
                // Runs even when loading fails, so the wait overlay never stays up.
                IsBusy = false;
            }
        }
    }
}
