// Stand-in for the phone's launcher: starts the app's MainApplication, then its MainActivity
// through an Intent, as Android does when the app's icon is tapped; prints each page as it is
// shown (its type, title and the text of its entries, a password's left out); for each line read
// on standard input, follows a link to the address the line holds in the web page shown, or else
// sends MainActivity a Back key press; says so and ends once the activity has finished.
using Android.App;
using Android.Content;
using Android.Runtime;
using Android.Views;

var application = new JalneVia.MainApplication(IntPtr.Zero, JniHandleOwnership.DoNotTransfer);
application.OnCreate();
Microsoft.Maui.Controls.Application.Current!.PageAppearing += (_, page) =>
    Console.WriteLine($"Page: {page.GetType().Name} \"{page.Title}\"" + string.Concat(page.GetVisualTreeDescendants()
        .OfType<Microsoft.Maui.Controls.Entry>().Where(e => !e.IsPassword).Select(e => $" [{e.Text}]")));

application.StartActivity(new Intent(Intent.ActionMain).SetClass(application, typeof(JalneVia.MainActivity)));

string? line;
while ((line = Console.ReadLine()) != null)
{
    var activity = Activity.Foreground!;
    var shown = Microsoft.Maui.Controls.Shell.Current?.CurrentPage?.GetVisualTreeDescendants().OfType<Microsoft.Maui.Controls.WebView>().FirstOrDefault();
    if (JalneVia.Helpers.ToolsClass.IsUrl(line) && shown != null && Android.Webkit.WebView.Of(shown) is { } web)
        await web.Follow(line);
    else
        activity.OnKeyDown(Keycode.Back, new KeyEvent(KeyEventActions.Down, Keycode.Back));
    if (activity.IsFinishing)
    {
        Console.WriteLine($"{activity.GetType().Name} finished: the app has left the screen");
        return;
    }
}
