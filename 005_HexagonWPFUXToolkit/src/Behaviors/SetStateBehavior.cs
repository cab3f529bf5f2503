/*
 * Moves an element into a visual state chosen by key. State is looked up in StateDictionary, and
 * the mapped name is passed to VisualStateManager.GoToElementState on TargetObject if set,
 * otherwise on the attached element. SetState runs when State changes after attachment, and again
 * whenever the attached element or TargetObject changes visibility, so the state is reapplied when
 * either is shown or hidden. The attached element's Tag holds the behavior, which lets one static
 * handler find it. The first successful change skips transitions, and later ones animate.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Interactivity;

// ReSharper disable once CheckNamespace
namespace Hexagon.WPF.UXToolkit.Behaviors
{
    public class SetStateBehavior
        : Behavior<FrameworkElement>
    {
        public string State
        {
            get { return (string)GetValue(StateProperty); }
            set { SetValue(StateProperty, value); }
        }

        public static readonly DependencyProperty StateProperty =
            DependencyProperty.Register("State", typeof(string), typeof(SetStateBehavior),
                new UIPropertyMetadata(UpdateState));

        public Dictionary<string, string> StateDictionary
        {
            get { return (Dictionary<string, string>)GetValue(StateDictionaryProperty); }
            set { SetValue(StateDictionaryProperty, value); }
        }

        public static readonly DependencyProperty StateDictionaryProperty =
            DependencyProperty.Register("StateDictionary", typeof(Dictionary<string, string>), typeof(SetStateBehavior),
                new UIPropertyMetadata());

        public FrameworkElement TargetObject
        {
            get { return (FrameworkElement)GetValue(TargetObjectProperty); }
            set { SetValue(TargetObjectProperty, value); }
        }

        public static readonly DependencyProperty TargetObjectProperty =
            DependencyProperty.Register("TargetObject", typeof(FrameworkElement), typeof(SetStateBehavior),
                new UIPropertyMetadata(TargetObjectChanged));

        private static void TargetObjectChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is SetStateBehavior behavior)) return;
            // Moving the handler from the old target to the new one leaves only one TargetObject
            // subscribed. A null new value just drops the old subscription.
            if (e.OldValue is FrameworkElement oldTarget) oldTarget.IsVisibleChanged -= behavior.OnTargetVisibilityChanged;
            if (behavior.TargetObject != null) behavior.TargetObject.IsVisibleChanged += behavior.OnTargetVisibilityChanged;
        }

        /// <summary>
        /// TargetObject's Tag is its own, so its handler belongs to the behavior.
        /// </summary>
        private void OnTargetVisibilityChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            SetState();
        }

        private static void OnVisibilityChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (!(sender is FrameworkElement control)) return;
            if (control.Tag is SetStateBehavior behavior) behavior.SetState();
        }

        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.IsVisibleChanged += OnVisibilityChanged;
            // This replaces any Tag the element already had, and OnVisibilityChanged relies on it
            // to reach this behavior.
            AssociatedObject.Tag = this;
        }

        protected override void OnDetaching()
        {
            AssociatedObject.IsVisibleChanged -= OnVisibilityChanged;
            if (TargetObject != null) TargetObject.IsVisibleChanged -= OnTargetVisibilityChanged;
        }

        /// <summary>
        /// This is cleared after the first state change that succeeds, so only that change runs
        /// without transitions.
        /// </summary>
        private bool _firstTime = true;

        private static void UpdateState(DependencyObject i_D, DependencyPropertyChangedEventArgs i_E)
        {
            // A State set before attachment is ignored here. It takes effect later, on the next
            // visibility change of the element.
            if (!(i_D is SetStateBehavior behavior) ||
                (behavior?.StateDictionary == null || behavior?.AssociatedObject == null || behavior.State == null)) return;

            behavior.SetState();
        }

        private void SetState()
        {
            var root = AssociatedObject;
            if (TargetObject != null) root = TargetObject;
            var dictionary = StateDictionary;
            // StateDictionary has no change callback, so replacing it takes effect only on the
            // next State or visibility change.
            if (dictionary == null || State == null) return;
            // A key missing from the dictionary leaves the current visual state unchanged.
            if (!dictionary.ContainsKey(State)) return;

            // GoToElementState looks for state groups defined on root itself, not in a control
            // template. The third argument turns transitions off on the first call.
            VisualStateManager.GoToElementState(root, dictionary[State], !_firstTime);
            _firstTime = false;
        }
    }
}
