namespace ElvaRia.Library.Api.Client.Models.Authorization.Client
{
  public class CvTokenResponse
  {
    //
    // Summary:
    //     Gets or sets the access token.
    public string access_token { get; set; }

    //
    // Summary:
    //     Gets or sets the length of time (seconds) that the access token is valid for.
    public int expires_in { get; set; }

    //
    // Summary:
    //     Gets or sets the type of the token.
    public string token_type { get; set; }

    //
    // Summary:
    //     Gets or sets the refresh token.
    public string refresh_token { get; set; }

    //
    // Summary:
    //     Gets or sets the error.
    public string error { get; set; }

    //
    // Summary:
    //     Gets or sets the identifier token.
    public string id_token { get; set; }
  }
}
