/*
 * Keeps the updater's catalog state for the WPF views. It loads the app package catalog from the
 * server, or from an offline folder, fills the bound collections, counts pending updates and
 * raises toasts and notifications. Refresh is the central path: the connection-status mediator
 * message, SignalR messages and a safety timer all lead into it, and a static semaphore runs the
 * calls one at a time. Each Refresh raises OnCatalogChanging before loading and OnCatalogChanged
 * in its finally block; the constructor hooks the latter to copy the catalog into a shared offline
 * folder. After a refresh, a background SignalR connection attempt starts if none is live.
 */
using Cannoli.v5_0.Base.ViewModels.Dynamic;
using Cannoli.v5_0.Interfaces;
using HexagonUpdater.DAL;
using HexagonUpdater.DAL.Helpers;
using HexagonUpdater.DAL.Interfaces;
using HexagonUpdater.DAL.LightDb;
using HexagonUpdater.DAL.Models;
using HexagonUpdater.DAL.Services;
using HexagonUpdater.Models;
using HexagonUpdater.Models.Enums;
using HexagonUpdater.Models.Interfaces;
using LiteDB;
using Newtonsoft.Json.Linq;
using NLog;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using Cannoli.Services;
using Cannoli.UniversalSettings;
using Microsoft.ApplicationInsights.DataContracts;
using SignalRCore;
using Updater.WPF.Interfaces;
using Updater.WPF.Utilities;
using Updater.WPF.ViewModels;
using MessageBox = Cannoli.Services.MessageBox.MessageBoxService;

namespace Updater.WPF.Services
{
	public class UpdateServiceViewModel : Core.ViewModelBase
	{
		#region Static Properties

		private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
		private readonly WebContentService _webContentService;
		private readonly GroupService _groupService;
		private readonly IConnectionService _signalRService;
		private readonly IMediator _mediator;
		private readonly ITelemetryClient _telemetryClient;
		/// <summary>
		/// Starts on a 7-day period in the constructor; ToggleSafetyTimer disposes and replaces it
		/// whenever the offline state flips.
		/// </summary>
		private System.Threading.Timer _safetyTimer;
		/// <summary>
		/// Null means no connection attempt is pending; Refresh clears it when a finished attempt
		/// left the service disconnected, so a new attempt can start.
		/// </summary>
		private Task _signalRInitTask;

		#endregion

		#region Properties

		public GlobalSettings GlobalSettings { get; }

		public IUpdaterDal UpdaterDal { get; }

		/// <summary>
		/// Re-read after each successful catalog load; only the first GlobalProperties record in
		/// the database is used.
		/// </summary>
		public GlobalProperties GlobalProperties { get; set; }

		/// <summary>
		/// The UniversalUpdater package whose identity matches the running build's configuration,
		/// or null when the catalog has none.
		/// </summary>
		public AppPackage UniversalUpdaterPackage
		{
			get => Get<AppPackage>();
			private set => Set(value);
		}

		/// <summary>
		/// Set only by the remote-file check in Refresh, for a UniversalUpdater package in
		/// UpdateAvailable or PasswordRequired state; otherwise it keeps its previous value.
		/// </summary>
		public bool IsUpdateAvailable
		{
			get => Get<bool>();
			set => Set(value);
		}

		public int AvailableUpdateCount
		{
			get => Get<int>();
			set => Set(value);
		}

		public ObservableCollection<ProductRemote> AllAppsCollections
		{
			get => Get<ObservableCollection<ProductRemote>>();
			set => Set(value);
		}

		/// <summary>
		/// A product appears here once if any of its packages is installed, however many are
		/// installed.
		/// </summary>
		public ObservableCollection<ProductRemote> InstalledAppsCollections
		{
			get => Get<ObservableCollection<ProductRemote>>();
			set => Set(value);
		}

		public ObservableCollection<ProductGroup> AllGroupsCollection
		{
			get => Get<ObservableCollection<ProductGroup>>();
			set => Set(value);
		}

		public ObservableCollection<ProductGroup> InstalledGroupsCollection
		{
			get => Get<ObservableCollection<ProductGroup>>();
			set => Set(value);
		}

		public ProductGroups GroupedProducts
		{
			get => Get<ProductGroups>();
			set => Set(value);
		}

		public List<Article> Articles
		{
			get => Get<List<Article>>();
			set => Set(value);
		}

		public List<Article> HeadlineArticles
		{
			get => Get<List<Article>>();
			set => Set(value);
		}

		public bool HeadlineArticlesAvailable
		{
			get => Get<bool>();
			set => Set(value);
		}

		/// <summary>
		/// One entry per ViewScopes value, labelled with the enum name.
		/// </summary>
		public List<ViewScopeViewModel> ViewScopeViewModels { get; set; } = new List<ViewScopeViewModel>();

		public DateTime? LastChecked
		{
			get => Get<DateTime>();
			set
			{
				// Computed before Set, so it compares the old and new timestamps; reloading a
				// catalog with the same timestamp sets false, which makes RefreshToasts skip all
				// toast work.
				IsCatalogUpdated = LastChecked != value;

				Set(value);
			}
		}

		public bool IsCatalogUpdated { get; set; }

		public Catalogs LastCheckedDatabase
		{
			get => Get<Catalogs>();
			set => Set(value);
		}

		public bool LastCheckedWasFromSocket
		{
			get => Get<bool>();
			set => Set(value);
		}

		public string CatalogInformation
		{
			get => Get<string>();
			set => Set(value);
		}

		#endregion

		#region Events

		public delegate void CatalogReadyEventHandler(object i_Sender);

		public event CatalogReadyEventHandler OnCatalogChanging;

		public event CatalogReadyEventHandler OnCatalogChanged;

		#endregion

		#region Member Props

		private readonly SignalRCoreBridge _signalRCoreBridge = new SignalRCoreBridge();

		#endregion

		#region Member Tasks

		/// <summary>
		/// Static, so every instance shares this single permit; Refresh holds it across all its
		/// awaits and releases it in finally.
		/// </summary>
		private static SemaphoreSlim semaphoreSlim = new SemaphoreSlim(1, 1);
		/// <summary>
		/// Null until the first offline check; see ToggleSafetyTimer for how null behaves.
		/// </summary>
		private bool? _offlineTimerEnabled;
		/// <summary>
		/// Cancelled on application exit, and replaced when Refresh discards a finished connection
		/// attempt.
		/// </summary>
		private CancellationTokenSource _cancellationTokenSource = new CancellationTokenSource();

		#endregion

		#region Ctor

		public UpdateServiceViewModel(GlobalSettings i_GlobalSettings, SignalRService i_SignalRService, IMediator i_Mediator, ITelemetryClient i_TelemetryClient, WebContentService i_WebContentService, GroupService i_GroupService)
		{
			GlobalSettings = i_GlobalSettings;
			// In the designer only GlobalSettings is assigned; every service and collection stays
			// null.
			if (IsInDesignMode) return;

			_webContentService = i_WebContentService;
			_groupService = i_GroupService;
			_signalRService = i_SignalRService;
			_mediator = i_Mediator;
			_telemetryClient = i_TelemetryClient;

			// One proxy configuration is shared by the DAL, the HTTP probe and the SignalR
			// service.
			GlobalSettings.ProxyConfiguration = Settings.Get("webconfiguration", new WebConfiguration());
			UpdaterDal = new UpdaterDal(new LightDbCatalogManager(), GlobalSettings.ProxyConfiguration);
			AccessKeyService.Load();
			// The stored setting overrides the cache location, with the current value as the
			// default.
			ClrExtensions.DownloadCacheLocation = Settings.Get("DownloadCacheLocation", ClrExtensions.DownloadCacheLocation);

			foreach (ViewScopes enumValue in Enum.GetValues(typeof(ViewScopes)))
			{
				ViewScopeViewModels.Add(new ViewScopeViewModel
				{
					ViewScope = enumValue,
					Label = enumValue.ToString()
				});
			}

			AllAppsCollections = new ObservableCollection<ProductRemote>();
			InstalledAppsCollections = new ObservableCollection<ProductRemote>();

			_signalRService.ProxyConfiguration = GlobalSettings.ProxyConfiguration;
			_signalRService.MessageReceivedAction = OnSignalRRefreshCatalog;
			// The weekly period is the online heartbeat; ToggleSafetyTimer swaps in a short period
			// while offline.
			_safetyTimer = new System.Threading.Timer(OnHeartbeatRefresh, null, TimeSpan.FromDays(7), TimeSpan.FromDays(7));

			// Only a true status triggers a socket-style refresh plus a notification push on the
			// UI thread; false messages, which Refresh itself sends when offline, are ignored
			// here.
			_mediator.Register("ConnectionStatusUpdate", async i_Obj =>
			{
				if (i_Obj as bool? == true)
				{
					DispatcherService.RunOnUi(async () =>
					{
						await Refresh(true);
						RefreshNotifications();
					});
				}
			});

			// Stops any pending SignalR initialization that was started with this token.
			Application.Current.Exit += (i_Sender, i_Args) =>
			{
				_cancellationTokenSource.Cancel();
			};

			OnCatalogChanged += CatalogManagerOnCatalogUpdated;
		}

		#endregion

		#region Timers

		/// <summary>
		/// Timer callbacks run on a pool thread, so the refresh is moved to the UI thread; it is
		/// not treated as coming from the socket.
		/// </summary>
		private void OnHeartbeatRefresh(object i_State)
		{
			DispatcherService.RunOnUi(async () =>
			{
				await Refresh();
			});
		}

		/// <summary>
		/// Runs after every Refresh, including busy or failed ones, because the event fires in
		/// finally. When online and a shared folder is configured, it writes a settings file that
		/// names that folder as server, copies the catalog database in if it is absent, then
		/// deletes every other .db file there. For example, if the catalog file is A.db and the
		/// folder also holds B.db, B.db is removed.
		/// </summary>
		private void CatalogManagerOnCatalogUpdated(object i_Sender)
		{
			if (GlobalSettings.IsOffline)
			{
				return;
			}


			// write catalog to shared folder
			try
			{
				ICatalogSettings catalogSettings = UpdaterDal.CatalogManager.Catalog;

				// Perform null check on sharedFolder
				var sharedFolder = Settings.Get("OfflineCatalogFolder", string.Empty);
				if (sharedFolder.IsNullOrEmpty())
				{
					return;
				}

				var fi = new DirectoryInfo(sharedFolder);
				if (!fi.Exists)
				{
					try
					{
						fi.Create();
					}
					catch (Exception e)
					{
						DispatcherService.RunOnUi(() =>
						{
							// Message boxes are shown on the UI thread because this handler may
							// run from a pool thread.
							CannoliMessageBox.Service.ShowError(string.Format(Properties.Resources.GroupService_UpdateOfflineCatalog_WriteError, sharedFolder, e.Message));
						});
						return;
					}
				}

				DefaultCatalogSettings catalogSettingsCopy = new DefaultCatalogSettings
				{
					Server = sharedFolder,
					File = catalogSettings.File
				};

				try
				{
					// Attempt catalog settings write
					string destCatalogFilepath = sharedFolder + @"\" + catalogSettings.File;
					JsonService.Serialize(catalogSettingsCopy, sharedFolder + @"\" + UpdaterDal.GetCatalogFilename());

					// An existing file of the same name is left as it is, not overwritten.
					if (!File.Exists(destCatalogFilepath))
					{
						// Copy the catalog file if it doesn't exist
						File.Copy(catalogSettings.File.ToUserDataFilename(), destCatalogFilepath, true);
					}
				}
				catch (Exception e)
				{
					DispatcherService.RunOnUi(() =>
					{
						CannoliMessageBox.Service.ShowError(string.Format(Properties.Resources.GroupService_UpdateOfflineCatalog_WriteError, sharedFolder, e.Message));
					});
					return;
				}
				

				foreach (FileInfo fileInfo in fi.GetFiles("*.db"))
				{
					if (!catalogSettings.File.Equals(fileInfo.Name))
					{
						try
						{
							fileInfo.Delete();
						}
						catch (Exception e)
						{
							// A file that cannot be deleted is skipped so the rest are still
							// processed.
							Console.WriteLine(e.Message);
						}
					}
				}
			}
			catch (Exception e)
			{
				Logger.Error(e, "Could not complete share catalog server logic");
			}
		}

		/// <summary>
		/// Accepts only a message whose code is "Refresh Catalog" or, ignoring case, the selected
		/// catalog's name. A JSON object without Code, or non-JSON text, is matched as the whole
		/// message; for example, {"Code":"Refresh Catalog"} passes and a message naming another
		/// catalog returns early.
		/// </summary>
		private async void OnSignalRRefreshCatalog(string i_Message)
		{
			string currentUpdaterCatalog = UpdaterDal.GetSelectedCatalog().ToString();
			// A work packet carries the refresh text or the catalog name in its Code.
			string code = JsonService.IsValidJson(i_Message) ? (JToken.Parse(i_Message) as JObject)?.Value<string>("Code") ?? i_Message : i_Message;
			// only accept latest version message
			if (!code.Equals("Refresh Catalog") && !code.Equals(currentUpdaterCatalog, StringComparison.InvariantCultureIgnoreCase))
			{
				return;
			}

			// The work packet is unpacked before the refresh; its keys are the package identities
			// that are matched below against installed packages.
			Dictionary<string, Models.DownloadInfo> updates = _signalRService.UnpackServerWorkPacket(i_Message);
			await Refresh(true);
			try
			{
				CleanDownloadCache();
			}
			catch (Exception e)
			{
				Logger.Error(e, "Could not properly clean past downloads");
			}

			// After the refresh, each installed package whose identity is in the packet and which
			// is still UpdateAvailable gets a toast, but only on Windows 10 with toasts enabled.
			if (InstalledAppsCollections != null)
			{
				if (!GlobalSettings.ShowToast || !GlobalSettings.IsWin10)
				{
					return;
				}

				foreach (string identity in updates.Keys)
				{
					foreach (ProductRemote model in InstalledAppsCollections)
					{
						AppPackage package = model.Packages.FirstOrDefault(i_X => i_X.Identity.Equals(identity, StringComparison.InvariantCultureIgnoreCase));
						if (package != null && package.State == ProductStates.UpdateAvailable)
						{
							_telemetryClient.TrackEvent("Socket update received", package);
							UpdateNoticiationService.CreateFutureToast(package);
						}
					}
				}
			}
		}

		/// <summary>
		/// Works only when the catalog timestamp changed. It gathers installed packages with
		/// pending updates, plus the UniversalUpdater package when IsUpdateAvailable, and keeps
		/// those not yet recorded in notificationHistory.db. Two or more new packages give one
		/// grouped toast; a single one gives its own toast.
		/// </summary>
		private void RefreshToasts(bool i_FromSocket)
		{
			if (InstalledAppsCollections != null)
			{
				if (!GlobalSettings.ShowToast || !GlobalSettings.IsWin10)
				{
					return;
				}

				try
				{
					List<AppPackage> availableUpdates = new List<AppPackage>();
					List<AppPackage> newest = new List<AppPackage>();

					if (IsCatalogUpdated)
					{
						availableUpdates.AddRange(AllAppsCollections
							.SelectMany(product => product.Packages, (product, package) => new { product, package })
							.Where(e => e.package.IsInstalled)
							.Where(e => e.package.IsUpdatePending)
							.Select(e => e.package));

						if (IsUpdateAvailable)
						{
							availableUpdates.Add(UniversalUpdaterPackage);
						}

						using (LiteDatabase storagedatabase = new LiteDatabase(ClrExtensions.ToAppDataFilename("notificationHistory.db")))
						{
							ILiteCollection<NotificationHistory> history = storagedatabase.GetCollection<NotificationHistory>();

							foreach (AppPackage availableUpdate in availableUpdates)
							{
								NotificationHistory notificationHistory = NotificationHistory.Create(availableUpdate);
								if (history.FindOne(i_X => i_X.Identity == notificationHistory.Identity) == null)
								{
									// The UniversalUpdater package is never recorded, so it is
									// offered again on every catalog change while its update stays
									// available.
									if (availableUpdate.Identity != UniversalUpdaterPackage?.Identity)
									{
										history.Insert(notificationHistory);
									}

									newest.Add(availableUpdate);
								}
							}

							history.EnsureIndex(i_X => i_X.Identity);
						}

						if (newest.Any())
						{
							if (newest.Count > 1)
							{
								UpdateNoticiationService.CreateFutureToast(newest);
							}
							else
							{
								UpdateNoticiationService.CreateFutureToast(newest.First());
							}
						}
					}
				}
				catch (Exception e)
				{
					Logger.Error(e, "Could not show toasts");
				}
			}
		}

		public async Task Refresh(bool i_FromSocket = false)
		{
			await semaphoreSlim.WaitAsync();
			try
			{
				#region Toggle offline mode if necessary

				// The offline flag comes from probing the server's catalog URL. Offline sends a
				// false connection status and switches to the fast timer; online goes back to the
				// weekly one.
				GlobalSettings.IsOffline = !UpdaterDal.HttpService.IsNetworkLikelyAvailable(ConfigurationManager.AppSettings["Server"] + "/" + ConfigurationManager.AppSettings["CatalogFile"] + "?<SAS_TOKEN_PLACEHOLDER>");
				if (GlobalSettings.IsOffline)
				{
					await _mediator.NotifyColleagues("ConnectionStatusUpdate", false);
					ToggleSafetyTimer(true);
				}
				else
				{
					ToggleSafetyTimer(false);
				}

				#endregion

				// don't allow a refresh while doing another refresh or toggling an update
				// it causes a lot of funky behavior with what we get back too quickly
				if (AllAppsCollections != null && AllAppsCollections.IsBusy())
				{
					// Returning here still runs the finally block, so telemetry ends, toasts are
					// checked, OnCatalogChanged fires and the semaphore is released.
					return;
				}

				_telemetryClient.StartOperation();
				_telemetryClient.TrackEvent("Refresh catalog");
				AppPackageCatalog appPackageCatalog = null;
				OnCatalogChanging?.Invoke(this);
				await _telemetryClient.DependencyOperationAsync(async () =>
				{
					// Offline, the catalog is read from the configured offline folder instead of
					// the server.
					string catalogUrl = GlobalSettings.IsOffline ? GlobalSettings.OfflineCatalogFolder : ConfigurationManager.AppSettings["Server"];

					appPackageCatalog = await UpdaterDal.InitializeAppPackageCatalog<LiteDbDataAccessLayer>(AccessKeyLocker.AccessKey, catalogUrl, GlobalSettings.IsOffline);
				}, "Refresh Catalog");

				// A failed load forces offline mode and clears the groups and info text; the app
				// collections keep their previous contents.
				if (appPackageCatalog == null)
				{
					GlobalSettings.IsOffline = true;
					DispatcherService.RunOnUi(() =>
					{
						GroupedProducts = new ProductGroups();
						CatalogInformation = string.Empty;
					});
					return;
				}

				GroupedProducts = await _groupService.LoadConfiguration(UpdaterDal);
				_groupService.AssignGroupsToProducts(GroupedProducts, appPackageCatalog);

				GlobalProperties = UpdaterDal.CatalogManager.UpdateManger.Database.ReadAll<GlobalProperties>().FirstOrDefault();
				string applicationInsightsKey = GlobalProperties?.Properties.GetValueOrDefault("GlobalApplicationInsightsKey", string.Empty);
				// A key present in the catalog is stored encrypted, and the telemetry operation is
				// closed and reopened around re-initializing analytics.
				if (applicationInsightsKey.IsNotNullOrEmpty())
				{
					Settings.Set("AIKey", CodedHelper.Encrypt(applicationInsightsKey));
					Settings.Save();
					_telemetryClient.EndOperation();
					AnalyticsService.Initialize();
					_telemetryClient.StartOperation();
				}

				// Awaited, so the bound collections are rebuilt on the UI thread and the update
				// count is final before the work below continues.
				await Application.Current.Dispatcher.InvokeAsync(() =>
				{
					LastCheckedDatabase = UpdaterDal.GetSelectedCatalog();
					LastChecked = UpdaterDal.CatalogManager.GetCurrentCatalogTimestamp();
					CatalogInformation = GlobalSettings.IsOffline ? $"{GlobalSettings.OfflineCatalogFolder} {LastChecked} {LastCheckedDatabase} v{ConfigurationManager.AppSettings["DatabaseVersion"]}"
																		  : $"{LastChecked} {LastCheckedDatabase} v{ConfigurationManager.AppSettings["DatabaseVersion"]} ";

					AllAppsCollections.Clear();
					InstalledAppsCollections.Clear();
					foreach (ProductRemote productModel in appPackageCatalog.Apps)
					{
						AllAppsCollections.Add(productModel);

						foreach (AppPackage package in productModel.Packages)
						{
							if (package.IsInstalled)
							{
								InstalledAppsCollections.Add(productModel);

								// Stops after the first installed package so a product is added
								// only once.
								break;
							}
						}
					}

					// The count of pending updates follows every refresh, connected or not.
					CalculateAvailableUpdate();
				});

				ProductRemote universalUpdater = UpdaterDal.CatalogManager.UpdateManger.GetProduct("UniversalUpdater");
				if (universalUpdater != null)
				{
					UpdaterDal.GetKeyLessUpdates(universalUpdater);

					// The expected identity is "UniversalUpdater/" followed by the build
					// configuration passed through WinToUnix.
					var currentIdentity = $"UniversalUpdater/{ AssemblyInfoHelper.GetConfiguration().WinToUnix() }";
					UniversalUpdaterPackage = universalUpdater.Packages.FirstOrDefault(i_X => i_X.Identity.Equals(currentIdentity, StringComparison.InvariantCultureIgnoreCase));
					if (UniversalUpdaterPackage != null)
					{
						if (UniversalUpdaterPackage.State == ProductStates.UpdateAvailable || UniversalUpdaterPackage.State == ProductStates.PasswordRequired)
						{
							// This check is not awaited, so IsUpdateAvailable may change after
							// Refresh has already returned.
							DispatcherService.RunOnUi(async () =>
							{
								try
								{
									IsUpdateAvailable = await UpdaterDal.HttpService.RemoteFileExist(UniversalUpdaterPackage.DownloadInfo.RemoteLocation);
								}
								catch (Exception e)
								{
									Logger.Error(e, "Issue connecting to server to check UU updates");
								}
							});
						}
					}
				}

				// A feed that cannot be loaded leaves an empty feed table, so the news shows no
				// articles rather than stale ones.
				try
				{
					await _webContentService.LoadFeedConfiguration(UpdaterDal);
				}
				catch (Exception e)
				{
					Logger.Error(e, "Could not load the news feed");
				}

				// Articles are fetched even when loading the feed failed; the headline list is the
				// same list instance.
				Articles = await _webContentService.GetArticles();
				HeadlineArticles = Articles;
				HeadlineArticlesAvailable = HeadlineArticles.Any();

				try
				{
					// A finished attempt that left the service disconnected is discarded, and its
					// token is cancelled and replaced.
					if (!_signalRService.GetIsConnected() && _signalRInitTask != null && _signalRInitTask.IsCompleted)
					{
						_cancellationTokenSource.Cancel(); // cancel it, and allow a new one to take its place
						_cancellationTokenSource = new CancellationTokenSource();
						_signalRInitTask = null;
					}

					if (!_signalRService.GetIsConnected() && _signalRInitTask == null)
					{
						// Connects off the UI thread. A refresh that came from the socket passes
						// false to InitializeService. Success pushes notifications; failure
						// reports a false connection status.
						_signalRInitTask = Task.Run(async () =>
						{
							try
							{
								_cancellationTokenSource.Token.ThrowIfCancellationRequested();
								await _signalRService.InitializeService(UpdaterDal, !i_FromSocket, _cancellationTokenSource.Token);
								RefreshNotifications();
							}
							catch (Exception ex)
							{
								Logger.Error(ex, "Unable to initialize SignalR task");
								await _mediator.NotifyColleagues("ConnectionStatusUpdate", false);
							}
						}, _cancellationTokenSource.Token);
					}
				}
				catch (Exception e)
				{
					Logger.Error(e, "Unable to initialize SignalR");
				}
			}
			catch (Exception e)
			{
				// Only the innermost exception message is shown to the user and logged.
				DispatcherService.RunOnUi(() =>
				{
					MessageBox messageBox = new MessageBox();
					messageBox.ShowError(e.GetBaseException().Message);
				});
				Logger.Error(e.GetBaseException());
			}
			finally
			{
				// The order matters: the semaphore is released last, so a waiting refresh starts
				// only after toasts and the shared-folder copy have run.
				_telemetryClient.EndOperation();
				LastCheckedWasFromSocket = i_FromSocket;
				RefreshToasts(i_FromSocket);
				OnCatalogChanged?.Invoke(this);
				semaphoreSlim.Release();
			}
		}

		#endregion

		#region Helpers

		/// <summary>
		/// Example traces: null to true installs the fast timer; true to true returns early; true
		/// to false restores the weekly timer. With null and false, neither branch matches, so the
		/// constructor's weekly timer stays in place and the state stays null.
		/// </summary>
		private void ToggleSafetyTimer(bool i_EnableOfflineTimer)
		{
			if (i_EnableOfflineTimer == _offlineTimerEnabled)
			{
				return;
			}

			#region Set up timer if offline

			if (i_EnableOfflineTimer && _offlineTimerEnabled != true)
			{
				_safetyTimer.Dispose();
				// A due time of 0 fires at once; that heartbeat refresh waits on the semaphore
				// until the current Refresh releases it, then probes the network again.
				_safetyTimer = new System.Threading.Timer(OnHeartbeatRefresh, null, 0, RandomTimer.Minutes(1, 5));
				_offlineTimerEnabled = true;
			}

			#endregion

			#region Clean up timer if online

			else if (!i_EnableOfflineTimer && _offlineTimerEnabled == true)
			{
				_safetyTimer.Dispose();
				_safetyTimer = new System.Threading.Timer(OnHeartbeatRefresh, null, TimeSpan.FromDays(7), TimeSpan.FromDays(7));
				_offlineTimerEnabled = false;
			}

			#endregion
		}

		/// <summary>
		/// Counts packages, not products, and skips filtered products; for example, one visible
		/// product with two installed pending packages adds 2.
		/// </summary>
		public int CalculateAvailableUpdate()
		{
			AvailableUpdateCount = 0;
			foreach (ProductRemote product in AllAppsCollections)
			{
				foreach (AppPackage package in product.Packages)
				{
					if (package.IsInstalled && package.IsUpdatePending && !product.IsFiltered)
					{
						AvailableUpdateCount++;
					}
				}
			}

			return AvailableUpdateCount;
		}

		/// <summary>
		/// Does nothing when an offline catalog folder is configured. Otherwise a background task
		/// keeps the cache files named by installed packages, the UniversalUpdater's installed
		/// packages, and the newest file in each leaf folder, then deletes every other cache file.
		/// </summary>
		private void CleanDownloadCache()
		{
			if (GlobalSettings.OfflineCatalogFolder.IsNotNullOrEmpty())
			{
				return;
			}

			// The installed list changes on the UI thread only, so the background work reads a copy
			// taken there.
			List<ProductRemote> installedApps = Application.Current.Dispatcher.Invoke(() => InstalledAppsCollections.ToList());
			Task.Run(() =>
			{
				List<string> safe = new List<string>();

				foreach (string cacheFile in Directory.EnumerateFiles(ClrExtensions.ToDownloadCache(), "*.*", SearchOption.AllDirectories))
				{
					foreach (ProductRemote product in installedApps)
					{
						foreach (AppPackage package in product.InstalledPackages)
						{
							Models.DownloadInfo downloadInfo = package.DownloadInfo;
							// Only the file name is compared, so a match protects a file in any
							// subdirectory of the cache.
							if (downloadInfo != null && downloadInfo.LocalFilename.Equals(Path.GetFileName(cacheFile)))
							{
								safe.Add(cacheFile);
							}

							if (package.BaselineDownloadInfo != null && package.BaselineDownloadInfo.LocalFilename.Equals(Path.GetFileName(cacheFile)))
							{
								safe.Add(cacheFile);
							}
						}
					}
				}

				{
					ProductRemote universalUpdater = UpdaterDal.CatalogManager.UpdateManger.GetProduct("UniversalUpdater");
					if (universalUpdater != null)
					{
						UpdaterDal.GetKeyLessUpdates(universalUpdater);
						safe.AddRange(Directory.EnumerateFiles(ClrExtensions.ToDownloadCache(), "*.*", SearchOption.AllDirectories)
							.SelectMany(cacheFile => universalUpdater.InstalledPackages, (cacheFile, appPackage) => new { cacheFile, appPackage })
							.Select(e => new { e, e.appPackage.DownloadInfo })
							.Where(e => e.DownloadInfo != null && e.DownloadInfo.LocalFilename.Equals(Path.GetFileName(e.e.cacheFile)))
							.Select(e => e.e.cacheFile));
					}
				}


				SearchPath(safe, ClrExtensions.ToDownloadCache());

				foreach (string cacheFile in Directory.EnumerateFiles(ClrExtensions.ToDownloadCache(), "*.*", SearchOption.AllDirectories))
				{
					if (!safe.Contains(cacheFile))
					{
						Logger.Debug("Deleting orphaned downloadCache (" + cacheFile + ")");
						File.Delete(cacheFile);
					}
				}
			});
		}

		/// <summary>
		/// In the case of using baselines, a cache file could be 3 or 4 directories deep. This method does a recursive search
		/// to find all our cached files and then we can order to return the latest version (sorted by file name, descending)
		/// and that is the one we want to keep for the next run.
		/// </summary>
		private static void SearchPath(List<string> i_Safe, string i_Path)
		{
			// A folder holding no files is searched further down. A folder holding files adds only
			// its last path in descending string order and is not descended into. For example,
			// with v1.zip and v2.zip it keeps v2.zip.
			foreach (string directory in Directory.EnumerateDirectories(i_Path))
			{
				if (!Directory.EnumerateFiles(directory).Any())
				{
					SearchPath(i_Safe, directory); // keep drilling down
				}
				else // this is where our baselines stop, and we start building the update logic
				{
					string safeFile = Directory.EnumerateFiles(directory).OrderByDescending(i_X => i_X).First();
					if (!i_Safe.Contains(safeFile))
					{
						i_Safe.Add(safeFile); // add in all of them
					}
				}
			}
		}

		/// <summary>
		/// Sends the update count only while SignalR is connected, using the static
		/// DynamicViewModelBase mediator rather than the injected one.
		/// </summary>
		public void RefreshNotifications()
		{
			if (_signalRService.GetIsConnected())
			{
				DynamicViewModelBase.Mediator.NotifyColleagues("OnNotificationAdded", CalculateAvailableUpdate());
			}
		}

		#endregion
	}
}
