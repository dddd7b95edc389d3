/*
 * After installation, rewrites the server part of a connection string in the application's
 * web.config. It acts only when the install context has a "server" parameter and both "db" and
 * "web" equal "1". It replaces the first "server=" segment with the given server, adding a comma
 * and the port unless the port is blank or 1433, keeps the other segments and saves the file. A
 * missing configuration or connection string raises ApplicationException.
 */
using System;
using System.Collections;
using System.Configuration;
using System.Configuration.Install;
using System.Linq;
using System.Web.Configuration;
using Configuration = System.Configuration.Configuration;

namespace RalveRen
{
    /// <summary>
    /// RunInstaller(true) marks the class so that installer tools such as InstallUtil create and
    /// run it.
    /// </summary>
    [System.ComponentModel.RunInstaller(true)]
    public class WebInstaller: System.Configuration.Install.Installer
    {
        private System.ComponentModel.IContainer components;

        public WebInstaller()
            : base()
        {
            InitializeComponent();
        }

        protected override void OnAfterInstall(IDictionary savedState)
        {
            base.OnAfterInstall(savedState);

            // Without a context or a "server" parameter, the installer returns and web.config is
            // left as it is.
            if (Context == null || Context.Parameters == null || !Context.Parameters.ContainsKey("server"))
            {
                return;
            }

            if(Context.Parameters["db"] == "1" && Context.Parameters["web"] == "1")
            {
                // Opens the web.config of the application at virtual path /RalveRen.
                Configuration config = WebConfigurationManager.OpenWebConfiguration("/RalveRen");
                if(config == null)
                {
                    throw new ApplicationException("Could not load web.config");
                }

                if(config.ConnectionStrings == null || config.ConnectionStrings.ConnectionStrings["MelretroRADIUS"] == null)
                {
                    throw new ApplicationException("Connection string MelretroRADIUS was not found in web.config file");
                }

                var cs = config.ConnectionStrings.ConnectionStrings["MelretroRADIUS"].ConnectionString;
                // For example, "Server=old;Database=x" with server "db1" and port "1500" becomes
                // "server=db1,1500;Database=x". With port 1433 or no port, it becomes
                // "server=db1;Database=x".
                var parts = cs.Split(';');
                var newcs = "";

                for (int i = 0; i < parts.Length; i++)
                {
                    string pair = parts[i];

                    // The key is matched after trimming and lowercasing, so "Server=" and "
                    // SERVER=" match too. A string with no such segment is saved unchanged.
                    if(!string.IsNullOrEmpty(pair) && pair.Trim().ToLower().StartsWith("server="))
                    {
                        newcs = "server=" + Context.Parameters["server"].Trim();

                        if (!string.IsNullOrWhiteSpace(Context.Parameters["port"]) && Context.Parameters["port"].Trim() != "1433")
                            newcs += "," + Context.Parameters["port"].Trim();

                        parts[i] = newcs;
                        // Only the first segment that starts with server= is replaced.
                        break;
                    }
                }

                config.ConnectionStrings.ConnectionStrings["MelretroRADIUS"].ConnectionString = String.Join(";", parts);

                config.Save(ConfigurationSaveMode.Minimal);
                config = null;
            }
        }

        /// <summary>
        /// Disposes the designer container when called with disposing set to true, then lets the
        /// base Installer dispose its own resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
        }

        #endregion Component Designer generated code
    }
}
