/*
 * A non-generic string-to-string dictionary, so XAML can create one for
 * SetStateBehavior.StateDictionary.
 */
using System.Collections.Generic;

namespace Hexagon.WPF.UXToolkit.Behaviors
{
    public class StateDictionary : Dictionary<string, string>
    {
    }
}
