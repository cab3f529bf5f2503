// Stand-in for the DesktopNotifications compat classes that desktop (Win32) apps use to show
// toasts and be activated from them through a COM server. Without the Windows toast host (see
// WindowsToastHost.cs) registration is kept in this process and no COM server or registry entry is
// made; the host's click comes in through Activate.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Runtime.InteropServices;
using Windows.UI.Notifications;

namespace DesktopNotifications
{
    /// <summary>
    /// The class a toast click activates. Derived classes carry the Guid that the app's shortcut
    /// names as its toast activator CLSID.
    /// </summary>
    public abstract class NotificationActivator : NotificationActivator.INotificationActivationCallback
    {
        public abstract void OnActivated(string i_InvokedArgs, NotificationUserInput i_UserInput, string i_AppUserModelId);

        void INotificationActivationCallback.Activate(string i_AppUserModelId, string i_InvokedArgs, NotificationUserInput i_UserInput)
        {
            OnActivated(i_InvokedArgs ?? string.Empty, i_UserInput, i_AppUserModelId);
        }

        [ComVisible(true)]
        public interface INotificationActivationCallback
        {
            void Activate(string i_AppUserModelId, string i_InvokedArgs, NotificationUserInput i_UserInput);
        }
    }

    /// <summary>
    /// The values the user entered on the toast, by input id.
    /// </summary>
    public class NotificationUserInput : ReadOnlyDictionary<string, string>
    {
        public NotificationUserInput(IDictionary<string, string> i_Inputs) : base(i_Inputs)
        {
        }
    }

    public static class DesktopNotificationManagerCompat
    {
        private static readonly object Sync = new object();
        private static string _aumid;
        private static Func<NotificationActivator> _activatorFactory;

        /// <summary>
        /// Sets the app user model id the toasts are shown under. T must carry the Guid that the
        /// shortcut's toast activator CLSID names.
        /// </summary>
        public static void RegisterAumidAndComServer<T>(string i_Aumid) where T : NotificationActivator
        {
            if (string.IsNullOrWhiteSpace(i_Aumid))
            {
                throw new ArgumentException("An app user model id is needed.", nameof(i_Aumid));
            }

            if (!Attribute.IsDefined(typeof(T), typeof(GuidAttribute)))
            {
                throw new ArgumentException(typeof(T).FullName + " needs a Guid attribute to be a toast activator.");
            }

            lock (Sync)
            {
                _aumid = i_Aumid;
            }
        }

        /// <summary>
        /// Registers T as the class that toast clicks activate while the app runs.
        /// </summary>
        public static void RegisterActivator<T>() where T : NotificationActivator, new()
        {
            lock (Sync)
            {
                _activatorFactory = () => new T();
            }
        }

        public static ToastNotifier CreateToastNotifier()
        {
            lock (Sync)
            {
                if (_aumid == null)
                {
                    throw new InvalidOperationException("Call RegisterAumidAndComServer before showing toasts.");
                }

                return ToastNotificationManager.CreateToastNotifier(_aumid);
            }
        }

        /// <summary>
        /// What the toast host does when a toast is clicked: a new activator gets the toast's
        /// launch arguments.
        /// </summary>
        internal static void Activate(string i_InvokedArgs, NotificationUserInput i_UserInput)
        {
            NotificationActivator.INotificationActivationCallback zActivator;
            string zAumid;
            lock (Sync)
            {
                if (_activatorFactory == null)
                {
                    throw new InvalidOperationException("Call RegisterActivator before toasts can activate the app.");
                }

                zActivator = _activatorFactory();
                zAumid = _aumid;
            }

            zActivator.Activate(zAumid, i_InvokedArgs, i_UserInput);
        }
    }
}
