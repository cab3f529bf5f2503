using System.Windows;
using Cannoli.Services.MessageBox.Types;

namespace Cannoli.Services.MessageBox
{
    /// <summary>
    /// Shows modal messages through System.Windows.MessageBox.
    /// </summary>
    public class MessageBoxService
    {
        public void ShowError(string i_Message)
        {
            System.Windows.MessageBox.Show(i_Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
        }

        public DialogResults ShowYesNo(string i_Message, string i_Caption, DialogIcons i_Icon)
        {
            return Show(i_Message, i_Caption, MessageBoxButton.YesNo, i_Icon);
        }

        public DialogResults ShowYesNoCancel(string i_Message, string i_Caption, DialogIcons i_Icon)
        {
            return Show(i_Message, i_Caption, MessageBoxButton.YesNoCancel, i_Icon);
        }

        private static DialogResults Show(string i_Message, string i_Caption, MessageBoxButton i_Buttons, DialogIcons i_Icon)
        {
            var image = i_Icon == DialogIcons.Warning ? MessageBoxImage.Warning : MessageBoxImage.Question;

            switch (System.Windows.MessageBox.Show(i_Message, i_Caption ?? string.Empty, i_Buttons, image))
            {
                case MessageBoxResult.Yes: return DialogResults.Yes;
                case MessageBoxResult.No:  return DialogResults.No;
                default:                   return DialogResults.Cancel;
            }
        }
    }
}
