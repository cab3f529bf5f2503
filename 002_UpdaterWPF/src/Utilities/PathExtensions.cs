/*
 * Rewrites path strings. PcToUnix and UnixToPc swap every backslash for a slash, or the reverse,
 * one character at a time. FileStripArguments tries six regular expressions in order and returns
 * the first match trimmed, or the input unchanged when none match. Patterns that require a
 * three-character extension come first, so a name with an extension is preferred over the looser
 * extensionless forms.
 */
using System;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Updater.WPF.Utilities
{
    public static class PathExtensions
    {
        public static string PcToUnix( this string i_Path )
        {
            var sb = new StringBuilder();

            for ( int i = 0; i < i_Path.Length; i++ )
            {
                char c = i_Path[i];

                if ( c == @"\"[0] )
                {
                    sb.Append( @"/" );
                }
                else
                {
                    sb.Append( c );
                }
            }

            return sb.ToString();
        }

        public static string UnixToPc( this string i_Path )
        {
            var sb = new StringBuilder();

            for (int i = 0; i < i_Path.Length; i++)
            {
                char c = i_Path[i];

                if (c == @"/"[0] )
                {
                    sb.Append(@"\");
                }
                else
                {
                    sb.Append(c);
                }
            }

            return sb.ToString();
        }

        public static string FileStripArguments( this string i_Filename )
        {
            string path = @"([a-zA-Z]:\\\\)?";
            string non_space_char = @"([^ <>|""])";
            string nonspace_filename = path + non_space_char + "+";
            // \.\w\w\w requires exactly three word characters after the dot, and the following \s
            // or $ stops anything longer from matching.
            string full_filename_with_drive = nonspace_filename + @"\.\w\w\w";
            string any_char = @"([^<>|""])";
            string full_filename_with_drive_with_space = path + any_char + "+";
            string full_filename_with_drive_with_space_with_ext = full_filename_with_drive_with_space + @"\.\w\w\w";
            string quoted_filename_with_space = "\"" + full_filename_with_drive_with_space + "\"";
            string quoted_filename_with_space_with_ext = "\"" + full_filename_with_drive_with_space_with_ext + "\"";
            string filename_match_nonspace_filename = "((" + nonspace_filename + ")|(" + quoted_filename_with_space + "))";
            string filename_match_nonspace_filename_ext = "((" + full_filename_with_drive + ")|(" + quoted_filename_with_space_with_ext + "))";
            string filename_match_quoted = "^" + full_filename_with_drive_with_space_with_ext;

            var regexs = new string[]
            {
                "^" + filename_match_nonspace_filename_ext + @"\s", // 1. nonspace filename (with extension) and argument(s)
                "^" + filename_match_nonspace_filename_ext + "$", // 2. nonspace filename (with extension) matched exactly
                filename_match_quoted + @"\s", // 3. quoted filename (with extension) and argument(s)
                filename_match_quoted + "$", // 4. quoted filename (with extension) matched exactly
                "^" + filename_match_nonspace_filename + @"\s", // 5. nonspace filename and argument(s)
                "^" + filename_match_nonspace_filename + "$" // 6. nonspace filename matched exactly
            };

            // Order matters: the first successful pattern wins.
            foreach ( string r in regexs )
            {
                Match m = Regex.Match( i_Filename, r, RegexOptions.IgnoreCase );

                if ( m.Success )
                {
                    return m.Value.Trim();
                }
            }

            // no match
            return i_Filename;
        }
    }
}
