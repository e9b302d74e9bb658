// Stand-in for the Plugin.LocalNotification package, which the registry does not serve: the calls
// MauiBadgerService and MauiProgram make and the event arguments App names. There is no
// notification shade here, so a shown notification is written as one line to standard output.
namespace Plugin.LocalNotification
{
    public class NotificationRequest
    {
        public int NotificationId { get; set; }
        public string Title { get; set; } = "";
        public string Description { get; set; } = "";
        public int BadgeNumber { get; set; }
    }

    public class LocalNotificationCenter
    {
        public static LocalNotificationCenter Current { get; } = new();

        public Task<bool> Show(NotificationRequest request)
        {
            Console.WriteLine($"Notification {request.NotificationId}: title \"{request.Title}\", text \"{request.Description}\", badge {request.BadgeNumber}");
            return Task.FromResult(true);
        }
    }

    public static class AppBuilderExtensions
    {
        public static MauiAppBuilder UseLocalNotification(this MauiAppBuilder builder) => builder;
    }
}

namespace Plugin.LocalNotification.EventArgs
{
    public class NotificationEventArgs : System.EventArgs
    {
        public NotificationRequest? Request { get; set; }
    }
}
