/*
 * Drives a visual state on a target element from a product state. The state name is the enum
 * value's name followed by "State", and it is applied to TargetObject whenever State or
 * AllowInstalls changes. StateSwitchEnabled can block the switch, and when installs are not
 * allowed, an available update is shown as up to date.
 */
using HexagonUpdater.Models;
using System.Windows;
using System.Windows.Interactivity;

namespace AppPackageControl
{
    public class SetStateBehavior : Behavior<UIElement>
    {
        public static readonly DependencyProperty StateProperty = DependencyProperty.Register("State", typeof(ProductStates), typeof(SetStateBehavior), new UIPropertyMetadata(UpdateState));

        public ProductStates State
        {
            get { return (ProductStates)GetValue(StateProperty);}
            set               { SetValue(StateProperty, value);}
        }

        /// <summary>
        /// Defaults to true. Changing it does not run UpdateState, so it only takes effect at the
        /// next change to State or AllowInstalls.
        /// </summary>
        public static readonly DependencyProperty StateSwitchEnabledProperty = DependencyProperty.Register("StateSwitchEnabled", typeof(bool), typeof(SetStateBehavior), new UIPropertyMetadata(true));

        public bool StateSwitchEnabled
        {
            get                 {return (bool)GetValue(StateSwitchEnabledProperty);}
            set                 {SetValue(StateSwitchEnabledProperty,value);}
        }

        public static readonly DependencyProperty AllowInstallsProperty = DependencyProperty.Register("AllowInstalls", typeof(bool), typeof(SetStateBehavior), new UIPropertyMetadata(UpdateState));

        public bool AllowInstalls
        {
            get { return (bool)GetValue(AllowInstallsProperty); }
            set { SetValue(AllowInstallsProperty, value); }
        }

        /// <summary>
        /// Changing the target alone applies no state; the next change to State or AllowInstalls
        /// does.
        /// </summary>
        public static readonly DependencyProperty TargetObjectProperty = DependencyProperty.Register("TargetObject", typeof (FrameworkElement), typeof (SetStateBehavior), new UIPropertyMetadata(null));

        public FrameworkElement TargetObject
        {
            get { return (FrameworkElement)GetValue(TargetObjectProperty);}
            set                           { SetValue(TargetObjectProperty, value);}
        }

        private static void UpdateState(DependencyObject i_D, DependencyPropertyChangedEventArgs i_E)
        {
            if (i_D == null) return;

            var behavior = i_D as SetStateBehavior;

            // For example, State UpdateAvailable gives "UpdateAvailableState", which the check
            // below replaces with "UpToDateState" when AllowInstalls is false.
            string stateTarget = behavior.State + "State";

            if (!behavior.StateSwitchEnabled) return;

            if (!behavior.AllowInstalls && stateTarget == "UpdateAvailableState") stateTarget = "UpToDateState";
            
            // The named state must be declared on TargetObject itself, because GoToElementState
            // looks there and not in a control template.
            VisualStateManager.GoToElementState(behavior.TargetObject, stateTarget, true);
        }
    }
}
