using System.Globalization;

namespace Cannoli.Services.Services
{
    /// <summary>
    /// Turns a stored language code into a culture the application can use.
    /// </summary>
    public static class LanguageService
    {
        private const string DefaultLanguage = "en";

        /// <summary>
        /// The culture named by the code; an empty or unknown code gives English.
        /// </summary>
        public static LanguageInfo GetValidLanguage(string i_Code)
        {
            if (string.IsNullOrWhiteSpace(i_Code)) { return new LanguageInfo(CultureInfo.GetCultureInfo(DefaultLanguage)); }

            try
            {
                return new LanguageInfo(CultureInfo.GetCultureInfo(i_Code.Trim()));
            }
            catch (CultureNotFoundException)
            {
                return new LanguageInfo(CultureInfo.GetCultureInfo(DefaultLanguage));
            }
        }
    }

    public class LanguageInfo
    {
        public LanguageInfo(CultureInfo i_CultureInfo)
        {
            CultureInfo = i_CultureInfo;
        }

        public CultureInfo CultureInfo { get; }
    }
}
