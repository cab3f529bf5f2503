using System;

namespace HexagonUpdater.Models.Annotations
{
    /// <summary>
    /// Marks a member that is used only by reflection or markup.
    /// </summary>
    [AttributeUsage(AttributeTargets.All)]
    public sealed class UsedImplicitlyAttribute : Attribute
    {
    }
}
