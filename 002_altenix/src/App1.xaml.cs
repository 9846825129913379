/*
 * Stores the process's command-line arguments in a static field when the WPF application starts,
 * so other code can read them.
 */
using System.Windows;
using System.Diagnostics.CodeAnalysis;

namespace altenix
{
	/// <summary>
	/// Interaction logic for App1.xaml
	/// </summary>
	public partial class App : Application
	{
		[SuppressMessage("Microsoft.Security", "CA2104:DoNotDeclareReadOnlyMutableReferenceTypes")]
		public static string[] Args;
		public void App_Startup(object sender, StartupEventArgs e)
		{
			// Args stays null until this handler runs.
			Args = e.Args;
		}
	}
}
