/*
 * Sets the attached element's Visibility from a comparison between Binding and the text in Value.
 * UpdateVisibility runs once on attach and again whenever Binding changes, but only after the
 * behavior is attached. Equals and NotEqual compare both sides as lower-cased text; the other four
 * operators parse both sides as numbers. A true result applies VisibilityIfTrue and a false one
 * applies VisibilityIfFalse. Value, Operator and the two visibilities are only read during that
 * run, so changing them alone leaves the element's Visibility as it is.
 */
using System.Windows;
using System.Windows.Interactivity;

// ReSharper disable once CheckNamespace
namespace Hexagon.WPF.UXToolkit.Behaviors
{
    public class ControlVisibilityBehavior
        : Behavior<UIElement>
    {
        public object Binding
        {
            get { return GetValue(BindingProperty); }
            set { SetValue(BindingProperty, value); }
        }

        public string Value
        {
            get { return (string)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        /// <summary>
        /// Equals and NotEqual take the text branch of UpdateVisibility; the other four take the
        /// numeric branch.
        /// </summary>
        public enum Operators
        {
            Equals,
            NotEqual,
            GreaterThan,
            GreaterThanOrEqual,
            LessThan,
            LessThanOrEqual
        }

        public Operators Operator
        {
            get { return (Operators)GetValue(OperatorProperty); }
            set { SetValue(OperatorProperty, value); }
        }

        public Visibility VisibilityIfTrue
        {
            get { return (Visibility)GetValue(VisibilityIfTrueProperty); }
            set { SetValue(VisibilityIfTrueProperty, value); }
        }

        public Visibility VisibilityIfFalse
        {
            get { return (Visibility)GetValue(VisibilityIfFalseProperty); }
            set { SetValue(VisibilityIfFalseProperty, value); }
        }

        /// <summary>
        /// Only this property's callback re-runs the comparison. Value's callback just refreshes
        /// _isBool, and Operator has no callback.
        /// </summary>
        public static readonly DependencyProperty BindingProperty = DependencyProperty.Register("Binding",
            typeof(object), typeof(ControlVisibilityBehavior),
            new UIPropertyMetadata(BindingUpdated));

        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register("Value",
            typeof(string), typeof(ControlVisibilityBehavior),
            new UIPropertyMetadata(CheckIfBool));

        public static readonly DependencyProperty OperatorProperty = DependencyProperty.Register("Operator",
            typeof(Operators), typeof(ControlVisibilityBehavior),
            new UIPropertyMetadata());

        /// <summary>
        /// With both defaults, a true comparison shows the element and a false one collapses it,
        /// which frees its layout space.
        /// </summary>
        public static readonly DependencyProperty VisibilityIfTrueProperty = DependencyProperty.Register(
            "VisibilityIfTrue", typeof(Visibility), typeof(ControlVisibilityBehavior), new UIPropertyMetadata(Visibility.Visible));

        public static readonly DependencyProperty VisibilityIfFalseProperty = DependencyProperty.Register(
            "VisibilityIfFalse", typeof(Visibility), typeof(ControlVisibilityBehavior),
            new UIPropertyMetadata(Visibility.Collapsed));

        private static void BindingUpdated(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is ControlVisibilityBehavior behavior)) return;

            // Binding can be set from markup before the behavior is attached, when there is no
            // element yet. In that case OnAttached performs the first update instead.
            if (behavior.AssociatedObject == null) return;
            behavior.UpdateVisibility();
        }

        private void UpdateVisibility()
        {
            var result = false;

            // A null Binding is read as an empty string so the equality operators compare it as
            // text; the bound value itself is left as it is.
            var binding = Binding ?? "";

            if (Operator == Operators.Equals || Operator == Operators.NotEqual)
            {
                // Lower-casing makes the match ignore case. For example, a bool Binding of true
                // gives "True", which lowers to "true" and equals a Value of "TRUE".
                var bindingText = binding.ToString().ToLower();
                var valueText = (Value ?? "").ToLower();
                switch (Operator)
                {
                    case Operators.Equals:
                        result = bindingText == valueText;
                        break;

                    case Operators.NotEqual:
                        result = bindingText != valueText;
                        break;
                }
            }
            else
            {
                // Text that is no number counts as 0, as Value does.
                double bindingNumber;
                if (binding is string text) double.TryParse(text, out bindingNumber);
                else bindingNumber = System.Convert.ToDouble(binding);
                double.TryParse(Value, out var valueNumber);

                switch (Operator)
                {
                    case Operators.GreaterThan:
                        result = bindingNumber > valueNumber;
                        break;

                    case Operators.GreaterThanOrEqual:
                        result = bindingNumber >= valueNumber;
                        break;

                    case Operators.LessThan:
                        result = bindingNumber < valueNumber;
                        break;

                    case Operators.LessThanOrEqual:
                        result = bindingNumber <= valueNumber;
                        break;
                }
            }

            // An Operator outside the six named values leaves result false, so VisibilityIfFalse
            // applies.
            AssociatedObject.Visibility = result ? VisibilityIfTrue : VisibilityIfFalse;
        }

        private bool _isBool;

        /// <summary>
        /// Records whether Value reads as true or false in any letter case, so "True" and "FALSE"
        /// both set _isBool.
        /// </summary>
        private static void CheckIfBool(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is ControlVisibilityBehavior behavior)) return;
            var text = behavior.Value.ToUpper();
            behavior._isBool = (text == "TRUE") || (text == "FALSE");
        }

        protected override void OnAttached()
        {
            base.OnAttached();
            if (AssociatedObject == null) return;
            // This first evaluation covers a Binding that arrived before the element did.
            UpdateVisibility();
        }
    }
}
