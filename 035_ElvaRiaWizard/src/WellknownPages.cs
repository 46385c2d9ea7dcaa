/*
 * Reserved FollowingPage values that WizardService resolves itself; any other string, Cancelled
 * included, is matched case-insensitively against page names in the active wizard.
 */
namespace ElvaRia.Wizard {
    public static class WellknownPages {
        public const string First = "@first";
        public const string Last = "@last";
        public const string Next = "@next";
        public const string Previous = "@previous";
        public const string Skip = "@skip";
        public const string GlobalFirst = "@globalFirst";
        public const string GlobalLast = "@globalLast";
        public const string Cancelled = "Cancelled";
    }
}
