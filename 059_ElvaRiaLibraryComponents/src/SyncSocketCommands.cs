/*
 * Assigns fixed numbers to two commands: GetSsoUrl 38, GetOnlineUrl 39.
 */
namespace ElvaRia.Library.Components
{
    public enum SyncSocketCommands { 
        GetSsoUrl = 38,
        GetOnlineUrl = 39
    }
}
