/*
 * Produces tray icon images. DefaultIcon loads TrayIcon.ico from the application base directory
 * once and caches it, falling back to a blank bitmap. DrawNumber paints a red circle holding a
 * count, and DrawBang paints a yellow circle holding an "X". Both draw in the top-right corner of
 * a copy of that icon, and both shrink the font with FindBestFitFont until the text fits. Each
 * drawing method keeps its last result in its own field and frees the previous native icon handle
 * before storing the new one.
 */
using NLog;
using System;
using System.Drawing;
using System.Drawing.Text;
using System.Runtime.InteropServices;

namespace Updater.WPF.Services
{
    public static class GraphicsService
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Cached after the first successful load or fallback, so the file is read at most once per
        /// successful load.
        /// </summary>
        private static Icon _defaultIcon;
        /// <summary>
        /// Holds the last icon from DrawBang, so its native handle can be released before the next
        /// one replaces it.
        /// </summary>
        private static Icon _bangGdiHandle;
        /// <summary>
        /// Holds the last icon from DrawNumber, for the same handle release as the bang icon.
        /// </summary>
        private static Icon _badgeGdiHandle;

        /// <summary>
        /// Mediator message carrying the pending-update count that the tray badge draws.
        /// </summary>
        public const string OnNotificationAdded = nameof(OnNotificationAdded);

        /// <summary>
        /// Releases the HICON created by Bitmap.GetHicon. Icon.FromHandle does not take ownership
        /// of that handle, so it must be freed here.
        /// </summary>
        [DllImport( "user32.dll", CharSet = CharSet.Auto )]
        private static extern bool DestroyIcon( IntPtr i_Handle );

        public static Icon DefaultIcon
        {
            get
            {
                if ( _defaultIcon == null )
                {
                    try
                    {
                        // Throws when the file is missing or unreadable, which leads to the
                        // fallback in the catch.
                        _defaultIcon = Icon.ExtractAssociatedIcon( AppDomain.CurrentDomain.BaseDirectory + @"\TrayIcon.ico" );
                    }
                    catch ( Exception e )
                    {
                        Logger.Error( e );
                        // The fallback is a blank 32x32 image, so callers still receive an icon
                        // after a load failure.
                        using ( var b = new Bitmap( 32, 32 ) )
                        {
                            b.MakeTransparent( Color.White );
                            _defaultIcon = Icon.FromHandle( b.GetHicon() );
                        }
                    }
                }

                return _defaultIcon;
            }
        }

        public static Icon DrawNumber( int? i_Number )
        {
            // Null and zero both mean no badge, so the plain cached icon is returned.
            if ( i_Number == null || i_Number == 0 )
            {
                return DefaultIcon;
            }

            try
            {
                Bitmap existingIcon = DefaultIcon.ToBitmap();

                Graphics g = Graphics.FromImage( existingIcon );

                int denominator = 4;
                // The badge size follows the horizontal DPI. At 96 dpi, 96/4 = 24 px. On a 32 px
                // icon that gives left = 8, so the circle covers 8 to 32 across the top-right
                // corner.
                float markHeight = existingIcon.HorizontalResolution / denominator;

                float left = existingIcon.Width - markHeight;
                const float top = 0f;

                var r = new RectangleF( left, top, markHeight, markHeight );

                float width = r.Width;
                float height = r.Height;

                float emSize = height;

                var f = new Font( FontFamily.GenericSansSerif, emSize, FontStyle.Regular );

                f = FindBestFitFont( g, i_Number.ToString(), f, r.Size );

                SizeF stringSize = g.MeasureString( i_Number.ToString(), f );

                Color c = Color.FromArgb( 0xff, 0xd8, 0x2a, 0x2e );

                using ( var fill = new SolidBrush( c ) )
                using ( var textBrush = new SolidBrush( Color.White ) )
                {
                    g.FillEllipse( fill, left, top, width, height );
                    // Centres the measured text inside the circle's square.
                    g.DrawString( i_Number.ToString(), f, textBrush,
                                  left + ( width - stringSize.Width ) / 2, top + ( height - stringSize.Height ) / 2 );
                }

                f.Dispose();
                g.Dispose();

                // Frees the previous badge's handle. Any Icon returned by an earlier call to this
                // method stops being usable after this point.
                if ( _badgeGdiHandle != null )
                {
                    DestroyIcon( _badgeGdiHandle.Handle );
                }

                _badgeGdiHandle = Icon.FromHandle( existingIcon.GetHicon() );
                existingIcon.Dispose();

                return _badgeGdiHandle;
            }
            catch ( Exception e )
            {
                Logger.Error( e );
                return DefaultIcon;
            }
        }

        public static Icon DrawBang()
        {
            try
            {
                Bitmap existingIcon = DefaultIcon.ToBitmap();

                Graphics g = Graphics.FromImage( existingIcon );

                int denominator = 5;
                // Uses a denominator of 5, so at 96 dpi the mark is 19.2 px, smaller than the
                // number badge.
                float markHeight = existingIcon.HorizontalResolution / denominator;

                float left = existingIcon.Width - markHeight;
                const float top = 0f;

                var r = new RectangleF( left, top, markHeight, markHeight );

                float width = r.Width;
                float height = r.Height;

                const string text = "X";

                float emSize = height;

                var f = new Font( FontFamily.GenericMonospace, emSize, FontStyle.Bold );

                f = FindBestFitFont( g, text, f, r.Size );

                SizeF stringSize = g.MeasureString( text, f );

                Color c = Color.FromArgb( 0xff, 0xf4, 0xc4, 0x00 );

                using ( var fill = new SolidBrush( c ) )
                using ( var textBrush = new SolidBrush( Color.Black ) )
                {
                    g.FillEllipse( fill, left, top, width, height );
                    // The extra pixel shifts the "X" one pixel right of the centred position.
                    g.DrawString( text, f, textBrush, left + 1 + ( width - stringSize.Width ) / 2,
                                  top + ( height - stringSize.Height ) / 2 );
                }

                f.Dispose();
                g.Dispose();

                if ( _bangGdiHandle != null )
                {
                    DestroyIcon( _bangGdiHandle.Handle );
                }

                _bangGdiHandle = Icon.FromHandle( existingIcon.GetHicon() );
                existingIcon.Dispose();

                return _bangGdiHandle;
            }
            catch ( Exception e )
            {
                Logger.Error( e );
                return DefaultIcon;
            }
        }

        /// <summary>
        /// Shrinks the font by 10% per pass until the measured text fits both the width and the
        /// height. For example, sizes go 24, then 21.6, then 19.44, and so on. Every replaced font
        /// is disposed, including the one passed in, so callers must use only the returned font.
        /// </summary>
        private static Font FindBestFitFont( Graphics i_G, string i_Text, Font i_Font, SizeF i_ProposedSize )
        {
            while ( true )
            {
                SizeF size = i_G.MeasureString( i_Text, i_Font );

                if ( size.Height <= i_ProposedSize.Height && size.Width <= i_ProposedSize.Width )
                {
                    return i_Font;
                }

                Font oldFont = i_Font;
                i_Font = new Font( i_Font.Name, (float) ( i_Font.Size * 0.9 ), i_Font.Style );
                oldFont.Dispose();
            }
        }
    }
}
