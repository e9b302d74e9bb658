/*
 * Root Shell whose pages and routes come from its XAML.
 */
namespace JalneVia
{
    public partial class AppShell : Shell
    {
        public AppShell()
        {
            InitializeComponent();
        }
    }
}
