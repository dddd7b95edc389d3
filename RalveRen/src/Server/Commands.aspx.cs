/*
 * Lets an operator start, stop and send numbered custom commands to a Windows service on a machine
 * named in txtServerName. A ServiceController kept in session carries the connection across
 * postbacks, and ConnectToServer replaces it when the machine changes. Each action first calls
 * RefreshStatus, which rereads the status, shows it and toggles the buttons. The action then
 * returns silently unless the service is in the state it needs. Errors are shown in lblError.
 */
using System;
using System.ServiceProcess;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace RalveRen.Server
{
    public partial class Commands : Page
    {
        /// <summary>
        /// These are the codes passed to ServiceController.ExecuteCommand. They sit in the 128–255
        /// range that Windows sets aside for custom service control codes.
        /// </summary>
        private enum CustomCommands
        {
            ReloadServer = 130,
            ReloadClients = 131,
            ReloadProxy = 132,
            ReloadDictionary = 133,
            ClearLog = 134,
            RefreshNotifications = 135
        }

        /// <summary>
        /// The controller is kept in session, so one controller is shared by all requests of the
        /// same user session. It stays null until ConnectToServer has stored one.
        /// </summary>
        private ServiceController Service
        {
            get { return (ServiceController)Session["ServiceController"]; }
            set { Session["ServiceController"] = value; }
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            // Only the first request connects. Postbacks reuse the controller in session until
            // butChangeServer is clicked.
            if (IsPostBack) return;
            ConnectToServer();
        }

        protected void ButReloadConfig_Click(object sender, EventArgs e)
        {
            SendCommand((int)CustomCommands.ReloadServer);
        }

        protected void butReloadClients_Click(object sender, EventArgs e)
        {
            SendCommand((int)CustomCommands.ReloadClients);
        }

        protected void butReloadProxy_Click(object sender, EventArgs e)
        {
            SendCommand((int)CustomCommands.ReloadProxy);
        }

        protected void butReloadDictionary_Click(object sender, EventArgs e)
        {
            SendCommand((int)CustomCommands.ReloadDictionary);
        }

        protected void butClearLog_Click(object sender, EventArgs e)
        {
            SendCommand((int)CustomCommands.ClearLog);
        }

        protected void butNotifications_Click(object sender, EventArgs e)
        {
            SendCommand((int)CustomCommands.RefreshNotifications);
        }

        private void SendCommand(int command)
        {
            // Refreshing first updates the label and the buttons. It also guards the call, so a
            // command is sent only while the service reports Running.
            ServiceControllerStatus status = RefreshStatus();
            if (status != ServiceControllerStatus.Running) return;

            try
            {
                Service.ExecuteCommand(command);
            }
            catch (Exception ex)
            {
                lblError.Text = "Error: " + ex.Message;
                lblError.Visible = true;
            }
        }

        private void ConnectToServer()
        {
            try
            {
                // The old controller is disposed only after the new one is stored. If the
                // constructor throws, Service keeps the previous controller, and RefreshStatus
                // below shows that controller's state.
                ServiceController previous = Service;
                Service = new ServiceController("Melretro RADIUS Server", txtServerName.Text);
                if (previous != null) previous.Dispose();
            }
            catch (Exception ex)
            {
                lblError.Text = "Error: " + ex.Message;
                lblError.Visible = true;
            }

            RefreshStatus();
        }

        private ServiceControllerStatus RefreshStatus()
        {
            ServiceControllerStatus status = ServiceControllerStatus.Stopped;
            try
            {
                // Writing MachineName back shows which machine the session controller points at.
                // If Service is null, a NullReferenceException is raised here and handled by the
                // catch.
                txtServerName.Text = Service.MachineName;
                Service.Refresh();
                status = Service.Status;
                lblStatus.Text = status.ToString();
            }
            catch(Exception ex)
            {
                // Zero is not a named ServiceControllerStatus value, so the switch below takes its
                // default branch: a red label and disabled commands.
                status = 0;
                lblStatus.Text = "Error!";
                lblError.Text = "Error: " + ex.Message;
                lblError.Visible = true;
            }

            switch (status)
            {
                case ServiceControllerStatus.Running:
                    lblStatus.ForeColor = System.Drawing.Color.Green;
                    EnableButtons();
                    break;

                default:
                    lblStatus.ForeColor = System.Drawing.Color.Red;
                    DisableButtons();
                    break;
            }

            return status;
        }

        /// <summary>
        /// When the service is not running, only Start is enabled. butViewLog is set by neither
        /// this method nor EnableButtons.
        /// </summary>
        private void DisableButtons()
        {
            butStart.Enabled = true;
            butStop.Enabled = false;
            ButReloadConfig.Enabled = false;
            butReloadClients.Enabled = false;
            butReloadDictionary.Enabled = false;
            butReloadProxy.Enabled = false;
            butClearLog.Enabled = false;
            butNotifications.Enabled = false;
        }

        /// <summary>
        /// This is the mirror of DisableButtons for the Running state: Stop and every custom
        /// command are enabled, and Start is disabled.
        /// </summary>
        private void EnableButtons()
        {
            butStart.Enabled = false;
            butStop.Enabled = true;
            ButReloadConfig.Enabled = true;
            butReloadClients.Enabled = true;
            butReloadDictionary.Enabled = true;
            butReloadProxy.Enabled = true;
            butClearLog.Enabled = true;
            butNotifications.Enabled = true;
        }

        protected void butChangeServer_Click(object sender, EventArgs e)
        {
            ConnectToServer();
        }

        protected void butRefresh_Click(object sender, EventArgs e)
        {
            RefreshStatus();
        }

        protected void butStart_Click(object sender, EventArgs e)
        {
            ServiceControllerStatus status = RefreshStatus();
            // Start is attempted only from Stopped, so states such as StartPending return with no
            // message. The label still shows the state read before the call until butRefresh is
            // used.
            if (status != ServiceControllerStatus.Stopped) return;
            try
            {
                Service.Start();
            }
            catch (Exception ex)
            {
                lblError.Text = "Error: " + ex.Message;
                lblError.Visible = true;
            }
        }
        
        protected void butStop_Click(object sender, EventArgs e)
        {
            ServiceControllerStatus status = RefreshStatus();
            // Stop is attempted only from Running. As with Start, the displayed status is the one
            // read before the call.
            if (status != ServiceControllerStatus.Running) return;
            try
            {
                Service.Stop();
            }
            catch (Exception ex)
            {
                lblError.Text = "Error: " + ex.Message;
                lblError.Visible = true;
            }
        }

        protected void butViewLog_Click(object sender, EventArgs e)
        {
            Response.Redirect("viewlog.aspx");
        }
    }
}
