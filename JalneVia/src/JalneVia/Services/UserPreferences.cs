using EqCheckLib;

namespace JalneVia.Services
{
    /// <summary>
    /// The app's settings in the platform's preferences; a missing key reads as an empty string.
    /// </summary>
    public class UserPreferences : IUserPreferences
    {
        public void SetString(string key, string value) => Preferences.Default.Set(key, value);

        public string GetString(string key) => Preferences.Default.Get(key, string.Empty);

        public void DeleteString(string key) => Preferences.Default.Remove(key);
    }
}
