/*
 * Names fixed integer positions, grouped in the nested V8Lines class, so callers can use them
 * instead of bare numbers.
 */
namespace GarmeVik.Utils
{
    public class StateUtil
    {
        public class V8Lines
        {
            public const int VERSION = 0;
            public const int COMPANY_NAME = 1;
            /// <summary>
            /// The values leave gaps: positions 2 to 4 and 6 to 21 have no name here.
            /// </summary>
            public const int IS_INCHES = 5;
            public const int COUNTRY = 22;
            public const int USE_DARK_MODE = 23;
            public const int CULTURE = 24;
            public const int AUTO_MAXIMIZE = 25;
            public const int SIZE = 26;
        }
    }
}
