/*
 * Backs a window that describes one package. Assigning Selected derives IsDownloadSizeVisible,
 * CurrentVersion, InstalledDate and a label saying whether that date is a release or an install
 * date. An installed package whose version equals its baseline shows the baseline's remote date as
 * a release date. Any other installed package shows the last-write time of its identifying file as
 * the install date. Each derivation is wrapped so an exception is logged and the release-date
 * label is used. CloseCommand stores a package and closes the window with result true.
 */
using System;
using System.IO;
using Cannoli.v5_0.Commands;
using Cannoli.v5_0.Interfaces.Commands;
using NLog;
using Updater.WPF.Core;
using Updater.WPF.Services;
using Updater.WPF.Views.MainView;
using HexagonUpdater.Models;
using Models;

namespace Updater.WPF.Views.VersionInfoWindow
{
	/// <summary>
	/// Description of VersionInfoWindowViewModel.
	/// </summary>
	public class VersionInfoWindowViewModel : ViewModelBase
	{
		private static readonly Logger Logger = LogManager.GetCurrentClassLogger();

		#region UI Bindable Properties

		public IRelayCommand<AppPackage> CloseCommand { get; set; }
		public ProductRemote Product { get => Get<ProductRemote>(); set { Set(value); } }
		public string InstalledOrReleaseDateLabel { get => Get<string>(); set { Set(value); } }
		public AppPackage Selected 
		{ 
			get => Get<AppPackage>(); 
			set 
			{ 
				Set(value);
				// A null package is stored, but the previously derived values stay as they were.
				if (value != null)
				{
					try
					{
						// Also true when DownloadInfo is null, because a null nullable compares
						// unequal to 0; only a size of exactly zero hides it.
						IsDownloadSizeVisible = value.DownloadInfo?.RemoteSize != 0;
					}
					catch (Exception e)
					{
						Logger.Error($@"Could not determine downloadInfo size ({e})");
					}

					if (value.IsInstalled)
					{
						CurrentVersion = value.InstalledVersion;
						
						try
						{
							// Example: installed 2.1 with baseline 2.1 shows the baseline's
							// RemoteDateTime as the release date, while installed 2.2 falls
							// through to the file date.
							if (value.BaselineDownloadInfo != null && value.BaselineDownloadInfo.Version == CurrentVersion)
							{
								InstalledDate = value.BaselineDownloadInfo.RemoteDateTime;
								InstalledOrReleaseDateLabel = Properties.Resources.VersionInfo_ReleaseDate;
							}
							else
							{
								// Path.Combine throws if InstallPath or IdentifyingFile is null,
								// which lands in the catch below.
								var filename = Path.Combine(value.InstallPath, value.IdentifyingFile);
								InstalledDate = File.GetLastWriteTime(filename);

								InstalledOrReleaseDateLabel = Properties.Resources.VersionInfoWindowViewModel_Selected_INSTALLED_DATE;
							}
						}
						catch (Exception e)
						{
							Logger.Error(e, $@"Could not find the install date of {value.Identity}");
							// CurrentVersion is already set by this point, but InstalledDate keeps
							// whatever value it held before the failure.
							InstalledOrReleaseDateLabel = Properties.Resources.VersionInfo_ReleaseDate;
						}
					}
					else
					{
						try
						{
							// A null BaselineDownloadInfo clears CurrentVersion and InstalledDate, so
							// nothing of the package shown before stays.
							CurrentVersion = value.BaselineDownloadInfo?.Version;
							InstalledDate = value.BaselineDownloadInfo?.RemoteDateTime ?? default(DateTime);
							InstalledOrReleaseDateLabel = Properties.Resources.VersionInfo_ReleaseDate;
						}
						catch (Exception e)
						{
							Logger.Error(e, $@"Could not find the install date of {value.Identity}");
							InstalledOrReleaseDateLabel = Properties.Resources.VersionInfo_ReleaseDate;
						}
					}
				}
			} 
		}
		public bool IsDownloadSizeVisible { get => Get<bool>(); set { Set(value); } }
		public DateTime InstalledDate { get => Get<DateTime>(); set { Set(value); } }
		public Version CurrentVersion { get => Get<Version>(); set { Set(value); } }
		public GlobalSettings GlobalSettings { get => Get<GlobalSettings>(); set
			{ Set(value); } }

		public MainViewModel MainViewModel { get =>Get<MainViewModel>(); set
			{ Set(value); } }
		#endregion

		/// <summary>
		/// Initializes a new instance of the <see cref="VersionInfoWindowViewModel"/> class.
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public VersionInfoWindowViewModel(GlobalSettings i_GlobalSettings, MainViewModel i_MainViewModel)
		{
			CloseCommand = new RelayCommand<AppPackage>(DoCloseCommand);
			GlobalSettings = i_GlobalSettings;
			MainViewModel = i_MainViewModel;
		}

		public VersionInfoWindowViewModel()
		{
		}

		private void DoCloseCommand(AppPackage i_Obj)
		{
			// Stores the package passed as the command parameter, which reruns the Selected
			// derivations before the window closes with result true.
			Selected = i_Obj;
			WindowService.CloseWindowWithResult(typeof(VersionInfoWindow),true);
		}
	}
}
