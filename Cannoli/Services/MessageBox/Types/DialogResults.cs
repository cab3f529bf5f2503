namespace Cannoli.Services.MessageBox.Types
{
    public enum DialogResults
    {
        Yes,
        No,
        Cancel
    }
}
