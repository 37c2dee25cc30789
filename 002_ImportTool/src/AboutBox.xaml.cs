/*
 * Fills an About window with the running assembly's name and version, and closes it on OK.
 */
using System.Reflection;
using System.Windows;

namespace ImportTool
{
    /// <summary>
    /// Shows the program's name and its assembly version.
    /// </summary>
    public partial class AboutBox : Window
    {
        public AboutBox()
        {
            InitializeComponent();
            // GetExecutingAssembly returns the assembly holding this class, so the labels show
            // this program's own name and version.
            AssemblyName name = Assembly.GetExecutingAssembly().GetName();
            LBName.Content = name.Name;
            LBVersion.Content = "Έκδοση: " + name.Version.ToString();
        }

        void OkBT_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
