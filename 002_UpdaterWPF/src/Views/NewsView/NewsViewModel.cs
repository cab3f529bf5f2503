/*
 * Drives a headline slideshow over UpdateService.HeadlineArticles. WebContentService owns the
 * timer and raises OnAdvanceSlide, which moves CurrentArticleIndex forward and wraps to the start.
 * Setting the index resets the service's timer, so a manual pick restarts the interval. Auto-play
 * state is whatever ToggleSlideshowTimer returns. The parameterless constructor leaves the
 * services null, and setting CurrentArticleIndex dereferences WebContentService, so the index and
 * commands need the three-argument constructor.
 */
using System;
using Cannoli.v5_0.Commands;
using HexagonUpdater.Models;
using HexagonUpdater.Models.Interfaces;
using NLog;
using Updater.WPF.Core;
using Updater.WPF.Services;

namespace Updater.WPF.Views.NewsView
{
	/// <summary>
	/// Description of NewsViewViewModel.
	/// </summary>
	public class NewsViewModel : ViewModelBase
	{
		private static readonly Logger Logger = LogManager.GetCurrentClassLogger();

		private readonly ITelemetryClient _telemetryClient;
		public WebContentService WebContentService { get; set; }
		public UpdateServiceViewModel UpdateService { get; set; }

		public RelayCommand<string> LaunchUrlCommand { get; set; }
		public RelayCommand<object> SetCurrentCommand { get; set; }
		public RelayCommand ToggleAutoPlayCommand { get; set; }

		private System.Threading.Timer SlideshowTimer { get; set; }
		private const int quickRefresh = 1;
		private const int slowRefresh = 5;

		#region UI Bindable Properties

		/// <summary>
		/// Assigned from the result of ToggleSlideshowTimer in OnToggleAutoPlayCommand, so it
		/// follows the service's timer state rather than being flipped locally.
		/// </summary>
		public bool AutoPlaySlideshow { get => Get<bool>(); set { Set(value); } }

		public bool HasContent { get => Get<bool>(); set { Set(value); } }

		/// <summary>
		/// Every assignment calls WebContentService.ResetTimer, even when the value is unchanged,
		/// so both a manual selection and an automatic advance restart the slide interval.
		/// </summary>
		public int CurrentArticleIndex
		{
			get => Get<int>();
			set
			{
				Set(value);
				WebContentService.ResetTimer();
			}
		}

		#endregion UI Bindable Properties

		/// <summary>
		/// Initializes a new instance of the <see cref="NewsViewModel"/> class.
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
		public NewsViewModel(UpdateServiceViewModel i_UpdateService, ITelemetryClient i_TelemetryClient, WebContentService i_WebContentService)
			: this()
		{
			WebContentService = i_WebContentService;
			// Subscribes to slide advances; the subscription is never removed.
			WebContentService.OnAdvanceSlide += AdvanceSlide;

			_telemetryClient = i_TelemetryClient;

			UpdateService = i_UpdateService;
            LaunchUrlCommand = new RelayCommand<string>(OnLaunchUrlCommand);
			SetCurrentCommand = new RelayCommand<object>(OnSetCurrentCommand);
			ToggleAutoPlayCommand = new RelayCommand(() => OnToggleAutoPlayCommand());

			// Must run after WebContentService is assigned, because the index setter calls
			// ResetTimer on it.
			CurrentArticleIndex = 0;
			AutoPlaySlideshow = true;

			// HasContent is false when there is no update service, no article list, or an empty
			// list.
			if (UpdateService?.HeadlineArticles == null || UpdateService?.HeadlineArticles.Count == 0)
			{
				HasContent = false;
			}
			else
			{
				HasContent = true;
			}
		}

		public NewsViewModel()
		{

		}

		public void EnableNews()
		{
			OnToggleAutoPlayCommand(true);
		}

		public void DisableNews()
		{
			OnToggleAutoPlayCommand(false);
		}

		/// <summary>
		/// Null toggles the timer; true or false forces it on or off, which is how EnableNews and
		/// DisableNews use it.
		/// </summary>
		private void OnToggleAutoPlayCommand(bool? i_Override = null)
		{
			AutoPlaySlideshow = WebContentService.ToggleSlideshowTimer(i_Override);
		}

		/// <summary>
		/// Rechecks the headline list on every advance, so HasContent follows articles that appear
		/// or vanish after construction; the state argument is unused.
		/// </summary>
		private void AdvanceSlide(object state)
		{
			if (UpdateService?.HeadlineArticles == null || UpdateService?.HeadlineArticles.Count == 0)
			{
				HasContent = false;
				return;
			}
			HasContent = true;
			// Wraps to the first article. Example: with 3 articles, index 2 advances to 0.
			CurrentArticleIndex = CurrentArticleIndex + 1 >= UpdateService.HeadlineArticles.Count ? 0 : CurrentArticleIndex + 1;
		}

		private void OnSetCurrentCommand(object i_Obj)
		{
			// Accepts the binding's CommandParameter. For example, the string "2" or a boxed 2
			// becomes index 2, and a null parameter gives 0.
			CurrentArticleIndex = Convert.ToInt32(i_Obj);
		}

		private void OnLaunchUrlCommand(string i_Obj)
		{
			// Only a non-null string that passes IsUrl is recorded in telemetry and then handed to
			// Process.Start.
			if (i_Obj == null || !i_Obj.IsUrl())
			{
				return;
			}
			_telemetryClient.TrackRequest("Launching Url (" + i_Obj + ")", DateTimeOffset.UtcNow, TimeSpan.Zero);
			System.Diagnostics.Process.Start(i_Obj);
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
