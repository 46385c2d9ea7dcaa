/*
 * Delegate signatures for foot pedal button press and release handlers.
 */
namespace ElvaRia.Components.FootpedalLibrary {
    public delegate void ButtonPressHandler(object sender, FootpedalEventArgs e);
    public delegate void ButtonReleaseHandler(object sender, FootpedalEventArgs e);
}
