/*
 * Lists the supported installer languages, each pairing a display name with a two-letter culture
 * code that InstallParameters matches against the OS UI culture and State.dat.
 */
namespace GarmeVik.Utils
{
    public class Language
    {
        public Language()
        {
        }

        public Language(string displayName, string culture)
        {
            DisplayName = displayName;
            Culture = culture;
        }

        public string DisplayName { get; set; }

        public string Culture { get; set; }

        /// <summary>
        /// The "en" entry must stay, because the fallback lookup calls First on it.
        /// </summary>
        public static readonly Language[] Languages =
        {
            new Language("English", "en"),
            new Language("Español", "es"),
            new Language("język polski", "pl"),
            new Language("Magyar", "hu"),
            new Language("Italiano", "it"),
        };
    }
}
