/*
 * Backs a dialog for choosing another version of a product's package. Setting Product clears the
 * filter. A change to SearchString re-filters Product.OtherVersionPackages by a case-insensitive
 * substring match on DisplayName, using each package's IsFiltered flag.
 * ShowAlterateVersionsCommand picks a package and computes AreAllBaseline.
 * InstallAlternateVersionCommand then writes the chosen DownloadInfo into that Selected package
 * and closes the window with result true, so the show command must run first.
 */
using System;
using System.Linq;
using Cannoli.v5_0.Commands;
using Cannoli.v5_0.Interfaces.Commands;
using HexagonUpdater.Models;
using Models;
using Updater.WPF.Core;
using Updater.WPF.Services;
using Updater.WPF.Views.MainView;

namespace Updater.WPF.Views.OtherVersionsWindow
{
	/// <summary>
	/// Description of OtherVersionsWindowViewModel.
	/// </summary>
	public class OtherVersionsWindowViewModel : ViewModelBase
	{
		#region Properties (1) 

		/// <summary>
		/// Setting a product calls OnUpdateSearch with empty text, which unfilters every package of
		/// the new product; SearchString itself keeps its text.
		/// </summary>
		public ProductRemote Product { get => Get<ProductRemote>(); set { Set(value); OnUpdateSearch(""); } }

		public AppPackage Selected { get => Get<AppPackage>(); set { Set(value); } }

		#endregion Properties 


		#region UI Bindable Properties

		public IRelayCommand<AppPackage> CloseCommand { get; set; }
		public IRelayCommand<AppPackage> ShowAlterateVersionsCommand { get; set; }
		public IRelayCommand<DownloadInfo> InstallAlternateVersionCommand { get; set; }

		public GlobalSettings GlobalSettings { get => Get<GlobalSettings>(); set
			{ Set(value); } }

		public MainViewModel MainViewModel { get =>Get<MainViewModel>(); set
			{ Set(value); } }

		public bool AreAllBaseline { get => Get<bool>(); set { Set(value); } }
		/// <summary>
		/// Re-filters only when Set returns true, so assigning the same text again does nothing.
		/// </summary>
		public string SearchString { get => Get<string>(); set { if (Set(value))
					OnUpdateSearch(value); } }

		/// <summary>
		/// Each read of this property builds a new RelayCommand.
		/// </summary>
		public IRelayCommand<string> ShowWhatsNew =>
			new RelayCommand<string>(DoShowWhatsNew);
		#endregion

		private void DoShowWhatsNew(string i_Obj)
		{
			// A string that fails IsUrl is ignored.
			if (i_Obj.IsUrl())
			{
				System.Diagnostics.Process.Start(i_Obj);
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="OtherVersionsWindowViewModel"/> class.
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public OtherVersionsWindowViewModel(GlobalSettings i_GlobalSettings, MainViewModel i_MainViewModel)
		{
			CloseCommand = new RelayCommand<AppPackage>(DoCloseCommand);
			ShowAlterateVersionsCommand = new RelayCommand<AppPackage>(DoShowOtherDownloadsCommand);
			InstallAlternateVersionCommand = new RelayCommand<DownloadInfo>(DoInstallAlternateVersionCommand);
			GlobalSettings = i_GlobalSettings;
			MainViewModel = i_MainViewModel;
		}

		public OtherVersionsWindowViewModel()
		{
		}

		private void DoInstallAlternateVersionCommand(DownloadInfo i_Obj)
		{
			// Relies on Selected having been set by ShowAlterateVersionsCommand; the chosen
			// download replaces the package's DownloadInfo before the window closes.
			Selected.DownloadInfo = i_Obj;
			DoCloseCommand(Selected);
		}

		private void DoShowOtherDownloadsCommand(AppPackage i_Obj)
		{
			Selected = i_Obj;
			// True when every entry of OtherDownloads is a baseline, and also when the list is
			// empty, since Any finds nothing; one non-baseline entry makes it false.
			AreAllBaseline = !Selected.OtherDownloads.Any(x => !x.IsaBaseLine);
		}

		private void DoCloseCommand(AppPackage i_Obj)
		{
			Selected = i_Obj;
			// Selected stays assigned after the close, so the chosen package remains readable from
			// this model.
			WindowService.CloseWindowWithResult(typeof(OtherVersionsWindow),true);
		}

		private void OnUpdateSearch(string i_Str)
		{
			if (Product == null)
				{
				return;
			}
			foreach (var x in Product.OtherVersionPackages)
			{
				// Both sides are lowered before comparing, so the search "ed" matches the display
				// name "Editor 2"; empty text clears every filter.
				if (i_Str.IsNullOrEmpty() || x.DisplayName.ToLower().Contains(i_Str.ToLower()))
				{
					x.IsFiltered = false;
				}
				else
				{
					x.IsFiltered = true;
				}
			}
		}
		#region methods

		public override void Load()
		{

		}

		public override void UnLoad()
		{

		}

		#endregion methods
	}
}
