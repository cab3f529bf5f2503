/*
 * Shows Windows toast notifications for available updates, either one toast per package or one
 * summary toast for a list, immediately or after a configurable delay. Initialize must run first
 * to set the app id; until then every entry point returns without doing anything. Each
 * single-package toast gets a numeric tag that is persisted per package identity in Settings and
 * tracked in a shared dictionary, so a repeat replaces the earlier toast. That toast's icon is a
 * JPEG rendered from the package icon on the UI thread. The summary toast uses one fixed tag and
 * the application's .ico copied to the temp folder, and all toasts share one group that is cleared
 * from history when the application exits.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Cannoli.Services.Services;
using Cannoli.UniversalSettings;
using DesktopNotifications;
using HexagonUpdater.Models;
using HexagonUpdater.Models.Converters;
using Microsoft.Toolkit.Uwp.Notifications;
using NLog;
using Updater.WPF.Properties;
using Updater.WPF.Services;
using Updater.WPF.Utilities;
using Rectangle = System.Windows.Shapes.Rectangle;
using Size = System.Windows.Size;

namespace Updater.WPF.Services
{
    public static class UpdateNoticiationService
    {
        /// <summary>
        /// App id that is passed to every notification-history call; it stays null until Initialize
        /// runs, which leaves IsEnabled false.
        /// </summary>
        private static string _appId;
        private static string GlobalToastId = "098123098123";
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Maps each toast tag id to the package it was shown for. It is public and is locked on
        /// every access here because delayed toasts add to it from thread-pool threads.
        /// </summary>
        public static readonly Dictionary<int, AppPackage> PastNotificationAppPackages =
            new Dictionary<int, AppPackage>();

        /// <summary>
        /// Every toast is placed in this group so that the exit handler can clear them all with one
        /// RemoveGroup call.
        /// </summary>
        private static readonly string NotificationGroupId = "UniversalUpdater";

        /// <summary>
        /// Holds the pending delayed-toast tasks; it is always locked before it is touched because
        /// the tasks themselves change it when they finish.
        /// </summary>
        private static readonly List<Task>
            TimeDelayedToasts = new List<Task>();

        private static bool IsEnabled
        {
            get => _appId.IsNotNullOrEmpty();
        }

        /// <summary>
        /// Application.Current must already exist, since the exit handler is attached to it.
        /// Calling this more than once attaches another handler each time.
        /// </summary>
        public static void Initialize(string i_AppId)
        {
            _appId = i_AppId;

            Application.Current.Exit += (i_Sender, i_Args) =>
            {
                // Clears this app's toasts from notification history on exit, so that stale update
                // notices don't outlive the process.
                Windows.UI.Notifications.ToastNotificationManager.History.RemoveGroup(NotificationGroupId, _appId);
            };

            Logger.Trace("Toasts are enabled because proper OS version found");
        }

        /// <summary>
        /// Each call schedules its own toast with no de-duplication; calling it twice for the same
        /// package gives two delayed CreateToast calls, and the second one replaces the first toast
        /// through the shared tag id.
        /// </summary>
        public static void CreateFutureToast(AppPackage i_AppPackage)
        {
            if (!IsEnabled)
            {
                return;
            }

            // The log line is wrapped in a try so that a failure while building it, such as a null
            // DownloadInfo, does not stop the toast from being scheduled.
            try
            {
                Logger.Trace("Scheduling toast (" + i_AppPackage.DownloadInfo.DisplayName + " : " +
                             i_AppPackage.DownloadInfo.RemoteVersion + ")");
            }
            catch (Exception ex)
            {
                Logger.Error(ex, "Could not log toast");
            }

            var zDelayToast = new Task(async () =>
            {
                // The delay is read from the "ToastDelay" setting, in seconds, when the task runs.
                // It defaults to 120, so with no setting the toast appears two minutes after
                // scheduling.
                await Task.Delay(TimeSpan.FromSeconds(Settings.Get<int>("ToastDelay", 120)));
                CreateToast(i_AppPackage);
                // This runs on a thread-pool thread, so the list is locked against overlapping
                // scheduled toasts.
                lock (TimeDelayedToasts)
                {
                    TimeDelayedToasts.RemoveCompleted();
                }
            });
            // The task is added to the list before Start, so it is already tracked when its own
            // cleanup step runs later.
            lock (TimeDelayedToasts)
            {
                TimeDelayedToasts.Add(zDelayToast);
            }
            zDelayToast.Start();
        }

        /// <summary>
        /// Same scheduling as the single-package overload, but it ends in the summary toast, which
        /// shows only the list's count.
        /// </summary>
        public static void CreateFutureToast(List<AppPackage> i_AppPackage)
        {
            if (!IsEnabled)
            {
                return;
            }

            try
            {
                Logger.Trace($"Scheduling multi-toast ({i_AppPackage.Count}");
            }
            catch (Exception ex)
            {
                Logger.Error(ex, "Could not log toast");
            }

            var zDelayToast = new Task(async () =>
            {
                await Task.Delay(TimeSpan.FromSeconds(Settings.Get<int>("ToastDelay", 120)));
                CreateToast(i_AppPackage);
                lock (TimeDelayedToasts)
                {
                    TimeDelayedToasts.RemoveCompleted();
                }
            });
            lock (TimeDelayedToasts)
            {
                TimeDelayedToasts.Add(zDelayToast);
            }
            zDelayToast.Start();
        }

        public static void CreateToast(AppPackage i_AppPackage)
        {
            if (!IsEnabled)
            {
                return;
            }

            if (_appId.IsNullOrEmpty())
            {
                return;
            }

            int zToastId;

            // Delayed toasts run on thread-pool threads, so the counter and the tracked toasts
            // are locked while an id is taken.
            lock (PastNotificationAppPackages)
            {
                // The id is the one stored under the package identity with '/' replaced by '.'; if
                // none is stored, it defaults to the counter plus one. For example, with
                // ToastIdStart = 5 and no entry for "a/b", the id is 6; that matches 5 + 1, so the
                // counter becomes 6, "a.b" = 6 is saved, and the next new package gets 7.
                zToastId = Settings.Get<int>(i_AppPackage.Identity.Replace('/', '.'),
                    Settings.Get<int>("ToastIdStart", 0) + 1);

                // If a toast with this id is already tracked, the old toast is removed first and the
                // new one reuses the same tag, so the toast is replaced rather than repeated. Only new
                // ids advance the counter and get saved; a stored id, first shown after a restart,
                // leaves the counter where it is.
                if (PastNotificationAppPackages.ContainsKey(zToastId))
                {
                    try
                    {
                        Windows.UI.Notifications.ToastNotificationManager.History.Remove(
                            zToastId.ToString(), NotificationGroupId, _appId);
                        Logger.Debug("Toast removed");
                        PastNotificationAppPackages.Remove(zToastId);
                    }
                    catch
                    {
                        Logger.Debug("Toast not found");
                    }
                }
                else if (zToastId == Settings.Get<int>("ToastIdStart", 0) + 1)
                {
                    // The counter wraps to 0 at int.MaxValue, so the next new package gets id 1
                    // rather than overflowing.
                    Settings.Set("ToastIdStart", zToastId == int.MaxValue ? 0 : zToastId);
                    Settings.Set(i_AppPackage.Identity.Replace('/', '.'), zToastId);
                    try
                    {
                        // A failed save is only logged. The toast still shows, but the id may not
                        // survive a restart.
                        Settings.Save();
                    }
                    catch (Exception ex)
                    {
                        Logger.Error(ex, "Could not save settings");
                    }
                }
            }

            // The icon is cached as a .jpg named after the identity with '/' replaced by '_', so
            // each package has its own cached file.
            var zIconName = ("IconCache\\" + i_AppPackage.Identity.Replace('/', '_') + ".jpg").ToAppDataFilename();

            // WPF elements such as the Rectangle and RenderTargetBitmap have to be created on the
            // dispatcher's UI thread, and this method can be reached from a thread-pool thread
            // through the delayed toasts.
            WindowService.RunOnUi(() =>
            {
                CreateIconCache(i_AppPackage, zIconName);
                return true;
            });

            try
            {
                // Construct the visuals of the toast
                var zToastContent = new ToastContent
                {
                    Launch = $"action=update&appPackage={i_AppPackage.Identity}",
                    Visual = new ToastVisual
                    {
                        BindingGeneric = new ToastBindingGeneric
                        {
                            AppLogoOverride = new ToastGenericAppLogo
                            {
                                Source = "file://" + zIconName,
                                HintCrop = ToastGenericAppLogoCrop.Circle
                            },

                            Children =
                            {
                                new AdaptiveText()
                                {
                                    Text = i_AppPackage.DisplayName,
                                    HintMaxLines = 1
                                },

                                new AdaptiveText()
                                {
                                    Text = string.Format(Resources
                                        .UpdateNoticiationService_CreateToast_New_build___0___available_for_download_,
                                        i_AppPackage.DownloadInfo.RemoteVersion)
                                },

                                new AdaptiveText()
                                {
                                    Text = i_AppPackage.ReleaseNotes
                                },

                                new AdaptiveText()
                                {
                                    Text =
                                        Resources
                                            .UpdateNoticiationService_CreateToast_Click_to_install
                                }
                            }
                        }
                    }
                };

// Construct the toast notification
                var zToastXml = new Windows.Data.Xml.Dom.XmlDocument();
                zToastXml.LoadXml(zToastContent.GetContent());
                // The tag is the numeric id chosen above; together with the group, it is what
                // History.Remove uses to find and replace this toast later.
                var zToast = new Windows.UI.Notifications.ToastNotification(zToastXml)
                {
                    Tag = zToastId.ToString(),
                    Group = NotificationGroupId,
                };

// Show the toast. Be sure to specify the AppUserModelId on your application's shortcut!
                DesktopNotificationManagerCompat.CreateToastNotifier().Show(zToast);

                Logger.Trace("Toasted (" + i_AppPackage.DownloadInfo.DisplayName + " : " +
                             i_AppPackage.DownloadInfo.RemoteVersion + ")");
                // The package is recorded only after Show returns without an exception, so a toast
                // that failed to show is not treated as replaceable.
                lock (PastNotificationAppPackages)
                {
                    PastNotificationAppPackages.Add(zToastId, i_AppPackage);
                }
            }

            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        public static void CreateToast(List<AppPackage> i_AppPackage)
        {
            if (!IsEnabled)
            {
                return;
            }

            if (_appId.IsNullOrEmpty())
            {
                return;
            }

            try
            {
                // The summary toast always uses the same tag, so any earlier summary is removed
                // first. Removal throws when there is none, which is caught and only logged.
                Windows.UI.Notifications.ToastNotificationManager.History.Remove(
                    GlobalToastId, NotificationGroupId, _appId);
                Logger.Debug("Toast removed");
            }
            catch
            {
                Logger.Debug("Toast not found");
            }

            try
            {
                var zIconPath = Path.GetTempPath() + "\\uuApp.ico";
                // The .ico is copied only when it is missing, so an existing temp copy is reused
                // as it is.
                if (!File.Exists(zIconPath))
                {
                    File.Copy(AppDomain.CurrentDomain.BaseDirectory + "Application.ico", zIconPath);
                }

                // Construct the visuals of the toast
                var zToastContent = new ToastContent
                {
                    Visual = new ToastVisual
                    {
                        BindingGeneric = new ToastBindingGeneric
                        {
                            AppLogoOverride = new ToastGenericAppLogo
                            {
                                Source = "file://" + zIconPath,
                                HintCrop = ToastGenericAppLogoCrop.Circle
                            },
                            Children =
                            {
                                new AdaptiveText()
                                {
                                    // The summary names the application instead of a package and
                                    // shows only the count, for example "3" for a list of three
                                    // packages.
                                    Text = WindowService.ApplicationName,
                                    HintMaxLines = 1
                                },

                                new AdaptiveText()
                                {
                                    Text = string.Format(Resources
                                        .UpdateNoticiationService_CreateToast_There_are__0__updates_available,
                                        i_AppPackage.Count)
                                },

                                new AdaptiveText()
                                {
                                    Text =
                                        Resources
                                            .UpdateNoticiationService_CreateToast_Click_to_view
                                }
                            }
                        }
                    }
                };

// Construct the toast notification
                var zToastXml = new Windows.Data.Xml.Dom.XmlDocument();
                zToastXml.LoadXml(zToastContent.GetContent());
                var zToast = new Windows.UI.Notifications.ToastNotification(zToastXml)
                {
                    Tag = GlobalToastId,
                    Group = NotificationGroupId,
                };

// Show the toast. Be sure to specify the AppUserModelId on your application's shortcut!
                DesktopNotificationManagerCompat.CreateToastNotifier().Show(zToast);

                Logger.Trace($"Toasted multi-toast ({i_AppPackage.Count}");
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
            }
        }

        /// <summary>
        /// Draws the package icon into a 96x96 rectangle through the same converter used for
        /// display, then writes it out as a JPEG at 96 dpi.
        /// </summary>
        private static void CreateIconCache(AppPackage i_AppPackage, string i_IconName)
        {
            var zStringToDrawingBrushMultiConverter = new StringToDrawingBrushMultiConverter();
            var zSampleIcon = new Rectangle
            {
                Height = 96,
                Width = 96,
                Fill = (DrawingBrush) zStringToDrawingBrushMultiConverter.Convert(new object[]
                {
                    i_AppPackage.Icon,
                    i_AppPackage.Identity
                }, typeof(string), null, CultureInfo.CurrentCulture)
            };
            // At a resolution of 96 the scale is 1, so the 96x96 rectangle becomes a 96x96-pixel
            // image.
            zSampleIcon.ConvertToJpeg(i_IconName, 96d);
        }

        /// <summary>
        /// Called with a null filename, it still renders and encodes the image but writes nothing.
        /// File.Create overwrites an existing file, so the cached icon is refreshed on every toast.
        /// </summary>
        private static void ConvertToJpeg(this UIElement i_UiElement, string i_IconFilename, double i_Resolution)
        {
            // The JPEG bytes travel as a string decoded and re-encoded with Latin-1, which maps
            // every byte value to one character and back, so the file matches the encoder output.
            var zBitmapString = CreateJpeg(ConvertToBitmap(i_UiElement, i_Resolution));
            if (i_IconFilename != null)
            {
                try
                {
                    // Creates the cache folder on first use; without it, File.Create would fail
                    // for a missing directory.
                    if (!Directory.Exists(Path.GetDirectoryName(i_IconFilename)))
                    {
                        Directory.CreateDirectory(Path.GetDirectoryName(i_IconFilename));
                    }

                    using (var zFileStream = File.Create(i_IconFilename))
                    {
                        using (var zStreamWriter = new StreamWriter(zFileStream, Encoding.GetEncoding(28591)))
                        {
                            zStreamWriter.Write(zBitmapString);
                            zStreamWriter.Close();
                        }

                        zFileStream.Close();
                    }
                }
                catch (Exception ex)
                {
                    // A write failure is only logged, and the toast still points at whatever file
                    // exists at that path, if any.
                    Logger.Error(ex);
                }
            }
        }

        private static string CreateJpeg(RenderTargetBitmap i_Bitmap)
        {
            var encoder = new JpegBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(i_Bitmap));

            string jpegString;
            using (var ms = new MemoryStream())
            {
                encoder.Save(ms);
                // Save leaves the stream position at its end, so without this seek ReadToEnd would
                // return an empty string.
                ms.Seek(0, SeekOrigin.Begin);
                using (var reader = new StreamReader(ms, Encoding.GetEncoding(28591)))
                {
                    jpegString = reader.ReadToEnd();
                    reader.Close();
                }

                ms.Close();
            }

            return jpegString;
        }

        private static RenderTargetBitmap ConvertToBitmap(UIElement i_UiElement, double i_Resolution)
        {
            // Pixel size and dpi both scale with the resolution; at 192 the scale is 2, which
            // gives a 192x192-pixel bitmap at 192 dpi for a 96x96 element.
            var scale = i_Resolution / 96d;

            // Measuring with unbounded space lets the element report its natural size, which is
            // the explicit 96x96 for the icon rectangle.
            i_UiElement.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
            var size = i_UiElement.DesiredSize;

            // Arrange the element at (0,0) with its desired size.
            var arrangeRect = new Rect(size);
            // The element must be measured and arranged before Render; a detached element that has
            // not gone through layout has no size to draw.
            i_UiElement.Arrange(arrangeRect);

            var zRenderTargetBitmap = new RenderTargetBitmap(
                pixelWidth: (int) (scale * arrangeRect.Width),
                pixelHeight: (int) (scale * arrangeRect.Height),
                dpiX: scale * 96,
                dpiY: scale * 96,
                pixelFormat: PixelFormats.Default);

            // The element is rendered as laid out at (0,0), so the bitmap captures exactly its
            // arranged bounds.
            zRenderTargetBitmap.Render(i_UiElement);
            return zRenderTargetBitmap;
        }
    }
}
