// Stand-in for Expression Blend's Microsoft.Expression.Interactions (not served): the XAML prefix
// ei (xmlns http://schemas.microsoft.com/expression/2010/interactions) with DataStateBehavior and
// GoToStateAction, on the System.Windows.Interactivity that MvvmLightLibs brings.
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Interactivity;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://schemas.microsoft.com/expression/2010/interactions", "Microsoft.Expression.Interactions")]

namespace Microsoft.Expression.Interactions
{
    /// <summary>
    /// Moves the element to TrueState while Binding equals Value, else to FalseState.
    /// </summary>
    public class DataStateBehavior : Behavior<FrameworkElement>
    {
        public static readonly DependencyProperty BindingProperty = DependencyProperty.Register("Binding", typeof(object), typeof(DataStateBehavior), new PropertyMetadata(null, OnChanged));

        public object Binding
        {
            get { return GetValue(BindingProperty); }
            set { SetValue(BindingProperty, value); }
        }

        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register("Value", typeof(object), typeof(DataStateBehavior), new PropertyMetadata(null, OnChanged));

        public object Value
        {
            get { return GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        public static readonly DependencyProperty TrueStateProperty = DependencyProperty.Register("TrueState", typeof(string), typeof(DataStateBehavior), new PropertyMetadata(null, OnChanged));

        public string TrueState
        {
            get { return (string)GetValue(TrueStateProperty); }
            set { SetValue(TrueStateProperty, value); }
        }

        public static readonly DependencyProperty FalseStateProperty = DependencyProperty.Register("FalseState", typeof(string), typeof(DataStateBehavior), new PropertyMetadata(null, OnChanged));

        public string FalseState
        {
            get { return (string)GetValue(FalseStateProperty); }
            set { SetValue(FalseStateProperty, value); }
        }

        // A state is gone to only once the element is loaded: before that, the storyboards' targets may not exist yet.
        private bool _isLoaded;

        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.Loaded += OnLoaded;
            _isLoaded = AssociatedObject.IsLoaded;
            UpdateState(false);
        }

        protected override void OnDetaching()
        {
            AssociatedObject.Loaded -= OnLoaded;
            base.OnDetaching();
        }

        private void OnLoaded(object i_Sender, RoutedEventArgs i_E)
        {
            _isLoaded = true;
            UpdateState(false);
        }

        private static void OnChanged(DependencyObject i_D, DependencyPropertyChangedEventArgs i_E)
        {
            ((DataStateBehavior)i_D).UpdateState(true);
        }

        private void UpdateState(bool i_UseTransitions)
        {
            if (AssociatedObject == null || !_isLoaded)
            {
                return;
            }

            VisualStates.GoTo(AssociatedObject, IsMatch(Binding, Value) ? TrueState : FalseState, i_UseTransitions);
        }

        // Value usually comes from XAML as text: it is converted to the type of the bound value.
        private static bool IsMatch(object i_Bound, object i_Value)
        {
            if (i_Bound == null || i_Value == null)
            {
                return i_Bound == null && i_Value == null;
            }

            if (i_Value is string zText && !(i_Bound is string))
            {
                var zConverter = TypeDescriptor.GetConverter(i_Bound.GetType());
                if (!zConverter.CanConvertFrom(typeof(string)))
                {
                    return false;
                }

                try
                {
                    i_Value = zConverter.ConvertFromInvariantString(zText);
                }
                catch (System.Exception)
                {
                    return false;
                }
            }

            return Equals(i_Bound, i_Value);
        }
    }

    /// <summary>
    /// Moves the element to the visual state StateName when its trigger fires.
    /// </summary>
    public class GoToStateAction : TriggerAction<FrameworkElement>
    {
        public static readonly DependencyProperty StateNameProperty = DependencyProperty.Register("StateName", typeof(string), typeof(GoToStateAction), new PropertyMetadata(null));

        public string StateName
        {
            get { return (string)GetValue(StateNameProperty); }
            set { SetValue(StateNameProperty, value); }
        }

        protected override void Invoke(object i_Parameter)
        {
            VisualStates.GoTo(AssociatedObject, StateName, true);
        }
    }

    internal static class VisualStates
    {
        /// <summary>
        /// Goes to the state on the nearest element, the given one or an ancestor, whose visual
        /// state groups hold a state of that name. Nothing happens when no element holds it.
        /// </summary>
        public static void GoTo(FrameworkElement i_Element, string i_StateName, bool i_UseTransitions)
        {
            if (string.IsNullOrEmpty(i_StateName))
            {
                return;
            }

            for (DependencyObject zElement = i_Element; zElement != null; zElement = GetParent(zElement))
            {
                if (zElement is FrameworkElement zOwner && VisualStateManager.GetVisualStateGroups(zOwner)
                        .Cast<VisualStateGroup>().Any(i_Group => i_Group.States.Cast<VisualState>().Any(i_State => i_State.Name == i_StateName)))
                {
                    VisualStateManager.GoToElementState(zOwner, i_StateName, i_UseTransitions);
                    return;
                }
            }
        }

        private static DependencyObject GetParent(DependencyObject i_Element)
        {
            return (i_Element is Visual ? VisualTreeHelper.GetParent(i_Element) : null) ?? LogicalTreeHelper.GetParent(i_Element);
        }
    }
}
