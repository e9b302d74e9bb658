namespace JalneVia.Helpers
{
    public static class ToolsClass
    {
        /// <summary>True for an absolute http or https address.</summary>
        public static bool IsUrl(string text) =>
            Uri.TryCreate(text, UriKind.Absolute, out var uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps);
    }
}
