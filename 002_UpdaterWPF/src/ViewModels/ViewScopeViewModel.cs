/*
 * Pairs a view scope value with its display label.
 */
using HexagonUpdater.Models.Enums;

namespace Updater.WPF.ViewModels
{
    public class ViewScopeViewModel
    {
        public ViewScopes ViewScope { get; set; }
        public string Label { get; set; }
    }
}
