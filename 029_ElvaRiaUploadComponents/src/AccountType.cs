/*
 * Bit flags for account kinds; zero, Unknown, means no flag is set.
 */
using System;

namespace ElvaRia.Upload.Components {

    [Flags]
    public enum AccountType {
        Unknown = 0,
        Wireless = 1,
        Home = 2,
        Library = 4
    }
}
