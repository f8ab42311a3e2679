/*
 * Holds the signed-in user's identity and token values: ShareViewProxy.SetAuthData fills them, and
 * GetOAuth2Token reads the token back.
 */
namespace Autodesk.Connectivity.VaultConnect
{
    public class AuthData
    {
        public string User { get; set; }
        public string Email { get; set; }
        public string ID { get; set; }
        public bool IsLoginValid { get; set; }
        public bool IsOAuth2Available { get; set; }
        public string OAuth2Token { get; set; }
        public string AccessToken { get; set; }
    }
}
