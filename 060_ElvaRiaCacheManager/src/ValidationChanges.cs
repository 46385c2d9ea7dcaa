/*
 * Signature for handlers receiving a sender and ValidationChangedEventArgs when validation
 * changes.
 */
namespace ElvaRia.Cache.Manager
{
    #region ValidationChangedHandler

    public delegate void ValidationChangedHandler(object sender, ValidationChangedEventArgs e);

    #endregion
}
