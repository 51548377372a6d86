/*
 * Installs, uninstalls, starts and stops a Windows service named by cServiceName, whose executable
 * is expected in the same folder as this program's assembly. Window_Loaded binds the shared
 * controller to that name and starts a one-second timer. The timer and the handlers call
 * RefreshControls, which re-reads the service status and enables only the buttons that fit it.
 * Whether the service exists is checked by scanning every installed service.
 */
using System;
using System.Configuration.Install;
using System.ServiceProcess;
using System.Windows;
using System.Windows.Controls;
using System.Reflection;

namespace ServiceManager
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        const string cServiceName = "WatchDogService";
        /// <summary>
        /// This controller is reused for every status check, start and stop, and it has no service
        /// name until Window_Loaded sets one.
        /// </summary>
        System.ServiceProcess.ServiceController serviceController1 = new System.ServiceProcess.ServiceController();
        System.Windows.Threading.DispatcherTimer timer1 = new System.Windows.Threading.DispatcherTimer();

        public MainWindow()
        {
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            serviceController1.ServiceName = cServiceName;
            timer1.Tick += Timer_Tick;
            // A one-second interval lets the buttons follow status changes made outside this
            // window.
            timer1.Interval = new TimeSpan(0, 0, 1);
            timer1.Start();
            RefreshControls();
        }

        private void Timer_Tick(object sender, EventArgs e)
        {
           RefreshControls();
        }

        private void btnInstall_Click(object sender, RoutedEventArgs e)
        {
            if (!IsServiceExist(cServiceName))
            {
                try
                {
                    // Success is reported only if the service then appears in the service list, so
                    // a call that returns without error but registers nothing shows no message.
                    ManagedInstallerClass.InstallHelper(new string[] { System.IO.Path.Combine(System.IO.Path.GetDirectoryName(GetAppExePath()), "WatchdogService.exe") });
                    if(IsServiceExist(cServiceName))
                    {
                        MessageBox.Show("Install Watch Dog Service successful");
                    }
                }
                catch
                {
                    MessageBox.Show("Install Watch Dog Service Failed");
                }
            }

            RefreshControls();
        }
        private bool IsServiceExist(string serviceName)
        {
            bool bExist = false;
            ServiceController[] services = ServiceController.GetServices();

            foreach (ServiceController ss in services)
            {
                // Case is ignored, so a name that differs only in case counts as existing.
                if (ss.ServiceName.Equals(serviceName, StringComparison.CurrentCultureIgnoreCase))
                {
                    bExist = true;
                    break;
                }
            }
            return bExist;
        }
        private void RefreshControls()
        {
            // Refresh drops the cached Status so the checks below see the current state, and the
            // && skips reading Status when the service is absent.
            serviceController1.Refresh();

            bool isInstall = IsServiceExist(cServiceName);

            btnInstall.IsEnabled = !isInstall;
            btnUninstall.IsEnabled = isInstall;
            // In pending states such as StartPending, both Start and Stop stay disabled until the
            // service settles.
            btnStart.IsEnabled = isInstall && serviceController1.Status == ServiceControllerStatus.Stopped;
            btnStop.IsEnabled = isInstall && serviceController1.Status == ServiceControllerStatus.Running;
        }

        private void btnUninstall_Click(object sender, RoutedEventArgs e)
        {
            if (IsServiceExist(cServiceName))
            {
                try
                {
                    // Stop only asks the service to stop and does not wait for it to reach
                    // Stopped.
                    StopService();
                    // The "/u" switch makes InstallHelper uninstall the same executable path that
                    // install uses.
                    ManagedInstallerClass.InstallHelper(new string[] { "/u", System.IO.Path.Combine(System.IO.Path.GetDirectoryName(GetAppExePath()), "WatchdogService.exe") });
                    if (!IsServiceExist(cServiceName))
                    {
                        MessageBox.Show("Uninstall Watch Dog Service successful");
                    }
                }catch(Exception)
                {
                    MessageBox.Show("Uninstall Watch Dog Service Failed");
                }
            }
            
            RefreshControls();
        }

        private void btnStart_Click(object sender, RoutedEventArgs e)
        {
            if (IsServiceExist(cServiceName))
            {
                if (serviceController1.Status == ServiceControllerStatus.Stopped)
                {
                    try
                    {
                        // Start only sends the request, so the status may show StartPending until
                        // a later timer tick.
                        serviceController1.Start();
                    }
                    catch (InvalidOperationException)
                    {
                        MessageBox.Show("Start Watch Dog Service Failed");
                    }
                }
            }

            RefreshControls();
        }

        private void btnStop_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // StopService refreshes the buttons itself, and if Stop throws, the next timer
                // tick refreshes them instead.
                StopService();
            }
            catch (InvalidOperationException)
            {
                MessageBox.Show("Stop Watch Dog Service Failed");
            }

        }
        private void StopService()
        {
            if (IsServiceExist(cServiceName))
            {
                if (serviceController1.Status == ServiceControllerStatus.Running)
                {
                    serviceController1.Stop();
                }
            }

            RefreshControls();
        }
        public static string GetAppExePath()
        {
            Module[] modules = Assembly.GetExecutingAssembly().GetModules(false);
            // The first module's full path is this program's file, and its folder is where the
            // service executable is looked for.
            Module module = modules[0];
            return module.FullyQualifiedName;
        }
    }
}
