/*
 * Declares the WPF application class and exposes assembly metadata through Info.
 */
namespace ImportExcel2DB {
    public partial class Application : System.Windows.Application {
        
        public Application() {
        }

        internal Microsoft.VisualBasic.ApplicationServices.AssemblyInfo Info {
            [System.Diagnostics.DebuggerHidden]
            get {
                // Each read creates a fresh AssemblyInfo for the assembly containing this code.
                return new Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly());
            }
        }
    }
}
