namespace ElvaRia.LocalCache.Middleware
{
    /// <summary>
    /// Success reply of the auth endpoints: {"success": true}.
    /// </summary>
    public class OkResponse
    {
        public bool Success => true;
    }
}
