namespace Cannoli.Services.MessageBox.Types
{
    public enum DialogIcons
    {
        Question,
        Warning
    }
}
