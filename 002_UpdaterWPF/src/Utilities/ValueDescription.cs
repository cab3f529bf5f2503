/*
 * Pairs an untyped value with an untyped description.
 */
namespace Updater.WPF.Utilities
{
    public class ValueDescription
    {
        public object Value { get; set; }
        public object Description { get; set; }
    }
}
