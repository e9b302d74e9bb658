/*
 * Launches MainActivity as a new task once the device finishes booting, through a high-priority
 * exported receiver registered for the boot-completed broadcast.
 */
using Android.App;
using Android.Content;
using Android.OS;

namespace JalneVia
{
    [IntentFilter(new[] { Intent.ActionBootCompleted }, Priority = (int)IntentFilterPriority.HighPriority)]
    [BroadcastReceiver(Enabled = true, Exported = true)]
    public class BootReceiver : BroadcastReceiver
    {
        public override void OnReceive(Context context, Intent intent)
        {
            Intent i = new Intent();
            i.SetClass(context, typeof(MainActivity));
            // Starting an activity from a receiver's non-activity context requires the NewTask
            // flag.
            i.SetFlags(ActivityFlags.NewTask);
            context.StartActivity(i);
        }
    }
}
