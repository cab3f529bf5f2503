/*
 * Builds the prerequisite lists shown in the associated-updates dialog. Setting Package resets the
 * three lists and IsSatisfied, then runs CalculatePrerequisites twice, first over the required
 * prerequisite files and then over the optional ones, and sets the Has... flags from the results.
 * Each prerequisite is matched against installed packages from the shared UpdateServiceViewModel
 * and judged by PackageVersionRangeService, whose result decides which list, if any, gets a
 * selectable entry. The Update command is enabled only while a required or optional entry is
 * selected, and is re-checked whenever the mediator sends "EvaluateUpdateButton"; Update closes
 * the window with a true result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cannoli.v5_0.Commands;
using Cannoli.v5_0.Interfaces.Commands;
using HexagonUpdater.Models;
using NLog;
using Updater.WPF.Core;
using Updater.WPF.Services;

namespace Updater.WPF.Views.AssociatedUpdatesWindow
{
    public class AssociatedUpdatesWindowViewModel : ViewModelBase
    {
        /// <summary>
        /// Source of the installed and available app collections; only the parameterized
        /// constructor sets it.
        /// </summary>
        private readonly UpdateServiceViewModel _updateServiceViewModel;
        
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        
        /// <summary>
        /// Each Package set gives these new lists. RequiredPackages must be filled before the
        /// optional pass, because that pass skips recommendations already in the required list.
        /// </summary>
        public List<AppPackageSelectable> OptionalPackages { get => Get<List<AppPackageSelectable>>(); set => Set(value); }
        public List<AppPackageSelectable> RequiredPackages { get => Get<List<AppPackageSelectable>>(); set => Set(value); }
        public List<AppPackageSelectable> SatisfiedPackages { get => Get<List<AppPackageSelectable>>(); set => Set(value); }
        
        /// <summary>
        /// These flags are computed once in the Package setter and are not recomputed when an
        /// entry's IsSelected changes.
        /// </summary>
        public bool HasAnyRequiredPackages { get => Get<bool>(); set => Set(value); }
        public bool HasAnyOptionalPackages { get => Get<bool>(); set => Set(value); }
        public bool HasAnySatisfiedPackages { get => Get<bool>(); set => Set(value); }
        public bool HasAnyPackages { get => Get<bool>(); set => Set(value); }
        /// <summary>
        /// Starts true on each Package set and is combined only with required prerequisites, so
        /// optional prerequisites never make it false.
        /// </summary>
        public bool IsSatisfied { get => Get<bool>(); set => Set(value); }
        public IRelayCommand UpdateCommand { get; set; }
        /// <summary>
        /// Set by a field initializer, so both constructors get it.
        /// </summary>
        public IRelayCommand CloseCommand { get; set; } = new RelayCommand(() =>
        {
            WindowService.CloseWindow(typeof(AssociatedUpdatesWindow));
        });
            
        public AppPackage Package
        {
            get => Get<AppPackage>();
            set
            {
                // Must come first: the calls below read Package back through the getter.
                Set(value);
                
                OptionalPackages = new List<AppPackageSelectable>();
                RequiredPackages = new List<AppPackageSelectable>();
                SatisfiedPackages = new List<AppPackageSelectable>();

                IsSatisfied = true;

                // An exception stops evaluation part way; the lists keep what was already added,
                // and the Has... flags keep their earlier values.
                try
                {
                    // When PrerequisitesRequired is null the files argument is null and
                    // CalculatePrerequisites returns at once, leaving RequiredPackages empty.
                    CalculatePrerequisites(Package, Package.PrerequisitesRequired?.Files);
                    HasAnyRequiredPackages = RequiredPackages.Any();

                    // With i_AddRequired false, no required entries are added and IsSatisfied is
                    // untouched, but unsatisfied recommendations still reach OptionalPackages.
                    CalculatePrerequisites(Package, Package.PrerequisitesOptional?.Files, false);
                    HasAnyOptionalPackages = OptionalPackages.Any();

                    HasAnyPackages = HasAnyOptionalPackages || HasAnyRequiredPackages;
                    HasAnySatisfiedPackages = SatisfiedPackages.Any();
                }
                catch (Exception e)
                {
                    Logger.Error(e, "PreReq: Could not determine prerequisite files");
                }
            }
        }

        public AssociatedUpdatesWindowViewModel(UpdateServiceViewModel i_UpdateServiceViewModel)
        {
            _updateServiceViewModel = i_UpdateServiceViewModel;

            UpdateCommand = new RelayCommand(OnUpdateCommand, CanUpdateCommandExecute);

            // The payload is ignored; the message only makes the view re-query
            // CanUpdateCommandExecute after a selection change.
            Mediator.Register<string>("EvaluateUpdateButton", i_O =>
            {
                UpdateCommand.RaiseCanExecuteChanged();
            });
        }

        /// <summary>
        /// Leaves UpdateCommand and _updateServiceViewModel null; only CloseCommand is set.
        /// </summary>
        public AssociatedUpdatesWindowViewModel() {}

        /// <summary>
        /// On Update Button, we close the window and return that the user wants to update executable
        /// </summary>
        private void OnUpdateCommand() => WindowService.CloseWindowWithResult(typeof(AssociatedUpdatesWindow), true);

        
        /// <summary>
        /// This command require at least one item in the optional or required set be selected
        /// </summary>
        /// <returns></returns>
        private bool CanUpdateCommandExecute()
        {
            // OptionalPackages is null only before Package is first set, so Update stays disabled
            // until then.
            if (OptionalPackages != null)
            {
                // A null RequiredPackages gives a null bool? that GetValueOrDefault turns into
                // false. Example: one selected required entry and no optional entries gives true.
                return (((RequiredPackages?.Any(i_X => i_X.IsSelected)).GetValueOrDefault(false) || OptionalPackages.Any(i_X => i_X.IsSelected)));
            }

            return false;
        }
        
        public override void Load()
        {
        }

        public override void UnLoad()
        {
        }

        /// <summary>
        /// Evaluates prerequisites and updates the lists base on read data.
        /// </summary>
        /// <param name="i_Package"></param>
        /// <param name="i_Files"></param>
        private void CalculatePrerequisites(AppPackage i_Package, List<PreReqFile> i_Files, bool i_AddRequired = true)
        {
            // Null when the package declares no prerequisites of this kind.
            if (i_Files == null)
            {
                return;
            }

            foreach (var preReqFile in i_Files)
            {
                Logger.Trace("PreReq: Checking for (" + preReqFile.Name + ") to match requirement:" + preReqFile.Version + ")");

                // Takes collections whose Name is a prefix of the prerequisite name, then their
                // packages whose Identity starts with that name, ignoring case, and keeps the one
                // with the highest InstalledVersion; null if none match.
                var latestInstalled = _updateServiceViewModel
                                      .InstalledAppsCollections
                                      .Where(i_X => preReqFile.Name.StartsWith(i_X.Name, StringComparison.InvariantCultureIgnoreCase))
                                      .SelectMany(i_X => i_X.InstalledPackages)
                                      .Where(x => x.Identity.StartsWith(preReqFile.Name, StringComparison.InvariantCultureIgnoreCase))
                                      .OrderByDescending(i_X => i_X.InstalledVersion)
                                      .FirstOrDefault();

                if (latestInstalled == null)
                {
                    Logger.Info(" PreReq: " + preReqFile.Name + " not installed or could not be found in installed application list");
                }
                else
                {
                    Logger.Trace($" PreReq: Latest version installed for ({preReqFile.Name}) is package ({latestInstalled.DisplayName}) with version : {latestInstalled.InstalledVersion}");
                }
                
                // Candidate packages for this prerequisite, drawn from every known app collection,
                // not only installed ones.
                var allAvailableForVersionFile = preReqFile.ToValidAppPackages(_updateServiceViewModel.AllAppsCollections);
                // The evaluation weighs the latest installed package, which may be null, against
                // the candidates and the file's version range and conditions.
                var evaluation = new PackageVersionRangeService(latestInstalled, allAvailableForVersionFile, preReqFile);

                Logger.Trace($" PreReq: Is Satisfied = {evaluation.IsSatisfied}");

                Logger.Trace(preReqFile.Conditions.Any() ? $" PreReq: Are Conditions Met = {evaluation.ConditionsMet}" : " PreReq: No special Conditions specified");

                // When RequiredPackage is null this message reads latestInstalled, which is null
                // if nothing was found; the message then names no package.
                Logger.Trace(evaluation.RequiredPackage != null ? $" PreReq: Required version = {evaluation.RequiredPackage?.DownloadInfo.Version}" : $" PreReq: Required version satisfied with installed version ({latestInstalled?.DisplayName}) version : {latestInstalled?.InstalledVersion})");
                Logger.Trace($" PreReq: Recommended version = {evaluation.RecommendedPackage?.DownloadInfo.Version}");
                
                if (evaluation.VersionNotFound)
                {
                    Logger.Trace(" PreReq: Valid version not found");
                }
                
                if (i_AddRequired)
                {
                    // With &=, one unsatisfied required prerequisite keeps IsSatisfied false for
                    // the rest of the pass.
                    IsSatisfied &= evaluation.IsSatisfied;
                }

                // Unsatisfied prerequisites go to the Required or Optional list; satisfied ones are only collected for communicating satisfied packages
                if (evaluation.IsSatisfied == false)
                {
                    // In the optional pass a RequiredPackage is ignored even when present.
                    if (evaluation.RequiredPackage != null && i_AddRequired)
                    {
                        // Required entries start selected, so Update is enabled as soon as any
                        // exist.
                        RequiredPackages.Add(new AppPackageSelectable { AppPackage = evaluation.RequiredPackage, IsSelected = true });
                    }
                    
                    // We wont duplicate the requested required package and the optional package
                    if (evaluation.RecommendedPackage != null && RequiredPackages.All(i_X => i_X.AppPackage != evaluation.RecommendedPackage))
                    {
                        // Optional entries start unselected; the user must tick them.
                        OptionalPackages.Add(new AppPackageSelectable { AppPackage = evaluation.RecommendedPackage });
                    }
                }
                else if (evaluation.ConditionsMet)
                {
                    // A satisfied prerequisite is listed only if its conditions are also met;
                    // otherwise it is added to no list.
                    SatisfiedPackages.Add(new AppPackageSelectable { AppPackage = evaluation.Package });
                }
            }
        }
    }
}
