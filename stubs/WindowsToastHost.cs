// Stand-in for the Windows toast host (WinRT Windows.UI.Notifications and Windows.Data.Xml.Dom),
// which exists only on Windows 10. Shown toasts are kept per app id, so that Show, Remove and
// RemoveGroup act on them; nothing is drawn on the screen.
using System;
using System.Collections.Generic;

namespace Windows.Data.Xml.Dom
{
    /// <summary>
    /// The toast's XML document; LoadXml parses and checks the markup.
    /// </summary>
    public class XmlDocument : System.Xml.XmlDocument
    {
    }
}

namespace Windows.UI.Notifications
{
    using Windows.Data.Xml.Dom;

    public class ToastNotification
    {
        public ToastNotification(XmlDocument i_Content)
        {
            if (i_Content == null)
            {
                throw new ArgumentNullException(nameof(i_Content));
            }
        }

        public string Tag { get; set; }

        public string Group { get; set; }
    }

    public static class ToastNotificationManager
    {
        public static ToastNotificationHistory History { get; } = new ToastNotificationHistory();

        public static ToastNotifier CreateToastNotifier(string i_ApplicationId)
        {
            if (string.IsNullOrEmpty(i_ApplicationId))
            {
                throw new ArgumentException("An application id is needed to show toasts.", nameof(i_ApplicationId));
            }

            return new ToastNotifier(i_ApplicationId);
        }
    }

    public class ToastNotifier
    {
        private readonly string _applicationId;

        internal ToastNotifier(string i_ApplicationId)
        {
            _applicationId = i_ApplicationId;
        }

        public void Show(ToastNotification i_Notification)
        {
            if (i_Notification == null)
            {
                throw new ArgumentNullException(nameof(i_Notification));
            }

            ToastNotificationManager.History.Add(_applicationId, i_Notification);
        }
    }

    /// <summary>
    /// The toasts shown and not yet removed. A toast with the tag and group of one already shown
    /// replaces it.
    /// </summary>
    public class ToastNotificationHistory
    {
        private readonly List<KeyValuePair<string, ToastNotification>> _shown =
            new List<KeyValuePair<string, ToastNotification>>();

        internal void Add(string i_ApplicationId, ToastNotification i_Notification)
        {
            lock (_shown)
            {
                if (i_Notification.Tag != null)
                {
                    RemoveWhere(i_ApplicationId, i_Notification.Group, i_Notification.Tag);
                }

                _shown.Add(new KeyValuePair<string, ToastNotification>(i_ApplicationId, i_Notification));
            }
        }

        public void Remove(string i_Tag, string i_Group, string i_ApplicationId)
        {
            lock (_shown)
            {
                RemoveWhere(i_ApplicationId, i_Group, i_Tag);
            }
        }

        public void RemoveGroup(string i_Group, string i_ApplicationId)
        {
            lock (_shown)
            {
                RemoveWhere(i_ApplicationId, i_Group, null);
            }
        }

        // A null tag matches every toast of the group.
        private void RemoveWhere(string i_ApplicationId, string i_Group, string i_Tag)
        {
            _shown.RemoveAll(i_Pair => i_Pair.Key == i_ApplicationId && i_Pair.Value.Group == i_Group &&
                                       (i_Tag == null || i_Pair.Value.Tag == i_Tag));
        }
    }
}
