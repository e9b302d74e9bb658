using EqCheckLib;
using Plugin.LocalNotification;

namespace JalneVia.Platforms
{
    /// <summary>
    /// Sets the launcher badge through a local notification that carries the count.
    /// </summary>
    public class MauiBadgerService : IMauiBadgerService
    {
        public void PlatformSetNotificationCount(MauiBadgerEntity entity)
        {
            var request = new NotificationRequest
            {
                NotificationId = 1000,
                Title = entity.Title,
                Description = entity.Text,
                BadgeNumber = entity.Count,
            };
            LocalNotificationCenter.Current.Show(request);
        }
    }
}
