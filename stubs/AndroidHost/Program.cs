// Stand-in for the phone's launcher: starts the app's MainApplication, then its MainActivity
// through an Intent, as Android does when the app's icon is tapped; prints each page as it is
// shown (its type, title and the text of its entries, a password's left out); sends MainActivity
// a Back key press for each line read on standard input.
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

while (Console.ReadLine() != null)
    Activity.Foreground?.OnKeyDown(Keycode.Back, new KeyEvent(KeyEventActions.Down, Keycode.Back));
