// The window that names the database to open or create: a Jet file, or a SQL Server database
// with its server, failover partner and login. The choice is written into Globals.cAdoNet.
using System;
using System.Windows;
using System.Windows.Controls;
using MELRADEXLicenseLib4;

namespace SyncUtilLib
{
    /// <summary>
    /// Each public method casts the base's Window to OpenDatabaseWindow and forwards to the method
    /// of the same name, so the base constructor must receive that window type.
    /// </summary>
    internal class OpenDatabase : UtilDialog
    {
        public OpenDatabase() : base(new OpenDatabaseWindow())
        {
        }

        public void OpenExistingDB() => ((OpenDatabaseWindow)Window).OpenExistingDB();

        public void CreateNewDB() => ((OpenDatabaseWindow)Window).CreateNewDB();

        public void ChooseType(ref string Format, ref string SQLDBName, ref string SQLServer, ref string DataSource, ref string UserName, ref string Password, ref string SQLFailServer) =>
            ((OpenDatabaseWindow)Window).ChooseType(ref Format, ref SQLDBName, ref SQLServer, ref DataSource, ref UserName, ref Password, ref SQLFailServer);
    }

    /// <summary>
    /// ChooseType fills the fields from its ref arguments and reads them back after OK;
    /// AskForDatabase seeds it from Globals.cAdoNet, and SaveChoice then writes the still-filled
    /// fields into Globals.cAdoNet, so SaveChoice must follow a successful AskForDatabase.
    /// </summary>
    internal class OpenDatabaseWindow : Window
    {
        private readonly RadioButton m_IsJet = new RadioButton { Content = "Jet", Margin = new Thickness(8) };
        private readonly RadioButton m_IsSQL = new RadioButton { Content = "SQL Server", Margin = new Thickness(8) };
        private readonly TextBox m_JetPath = new TextBox();
        private readonly TextBox m_SQLServer = new TextBox();
        private readonly TextBox m_SQLFailServer = new TextBox();
        private readonly TextBox m_SQLDBName = new TextBox();
        private readonly TextBox m_UserName = new TextBox();
        private readonly PasswordBox m_Password = new PasswordBox();

        public OpenDatabaseWindow()
        {
            Title = MELRADEXMsgManager4.MELRADEXMsgManager4.cMELRADEX.ProductName;
            Width = 480;
            SizeToContent = SizeToContent.Height;
            var panel = new StackPanel { Margin = new Thickness(8) };
            panel.Children.Add(m_IsJet);
            AddField(panel, "Data Source", m_JetPath);
            panel.Children.Add(m_IsSQL);
            AddField(panel, "Server", m_SQLServer);
            AddField(panel, "Failover Partner", m_SQLFailServer);
            AddField(panel, "Database", m_SQLDBName);
            AddField(panel, "User ID", m_UserName);
            AddField(panel, "Password", m_Password);
            var ok = new Button { Content = "OK", Width = 90, Margin = new Thickness(8), HorizontalAlignment = HorizontalAlignment.Right, IsDefault = true };
            // OK closes the dialog with true and does no checking, so empty fields are accepted;
            // closing the window any other way makes ShowDialog return something other than true,
            // which ChooseType treats as a cancel.
            ok.Click += (sender, e) => DialogResult = true;
            panel.Children.Add(ok);
            Content = panel;
        }

        private static void AddField(Panel panel, string label, Control field)
        {
            panel.Children.Add(new Label { Content = label });
            panel.Children.Add(field);
        }

        /// <summary>Asks for an existing database; on OK its settings go into Globals.cAdoNet.</summary>
        public void OpenExistingDB()
        {
            // On cancel Globals.cAdoNet is left unchanged.
            if (AskForDatabase())
            {
                SaveChoice();
            }
        }

        /// <summary>Asks for a new database and creates it empty; its settings go into Globals.cAdoNet.</summary>
        public void CreateNewDB()
        {
            if (!AskForDatabase())
            {
                return;
            }
            // The choice must be saved first because ConnectString builds the connection string
            // from Globals.cAdoNet; creating before saving would use the previous settings.
            SaveChoice();
            try
            {
                var catalog = new ADOX.Catalog();
                catalog.Create(MELRADEXAdoXUtility.ConnectString(Globals.cAdoNet));
                ((ADODB.Connection)catalog.ActiveConnection).Close();
                catalog.ActiveConnection = null;
            }
            catch (Exception ex)
            {
                Globals.AssertDebugNotify(ex);
                // After a failed create the names are cleared, so Globals.cAdoNet no longer points
                // at a database that may not exist.
                Globals.cAdoNet.JetPath = "";
                Globals.cAdoNet.SQLDBName = "";
            }
        }

        /// <summary>Asks for the type and place of a database; Format comes back "Jet", "SQL", or "" when cancelled.</summary>
        public void ChooseType(ref string Format, ref string SQLDBName, ref string SQLServer, ref string DataSource, ref string UserName, ref string Password, ref string SQLFailServer)
        {
            m_IsJet.IsChecked = Format == "Jet";
            // Any Format other than "Jet", including "", selects SQL Server.
            m_IsSQL.IsChecked = Format != "Jet";
            m_JetPath.Text = DataSource;
            m_SQLServer.Text = SQLServer;
            m_SQLFailServer.Text = SQLFailServer;
            m_SQLDBName.Text = SQLDBName;
            m_UserName.Text = UserName;
            m_Password.Password = Password;
            if (ShowDialog() != true)
            {
                Format = "";
                return;
            }
            // Every text field is trimmed, but the password is kept exactly as typed.
            Format = m_IsJet.IsChecked == true ? "Jet" : "SQL";
            DataSource = m_JetPath.Text.Trim();
            SQLServer = m_SQLServer.Text.Trim();
            SQLFailServer = m_SQLFailServer.Text.Trim();
            SQLDBName = m_SQLDBName.Text.Trim();
            UserName = m_UserName.Text.Trim();
            Password = m_Password.Password;
        }

        private bool AskForDatabase()
        {
            string format = Globals.cAdoNet.IsJet ? "Jet" : "SQL";
            string jetPath = Globals.cAdoNet.JetPath, server = Globals.cAdoNet.SQLServerName, failServer = Globals.cAdoNet.SQLFailoverPartner;
            // User name and password always start blank; the stored Register1 and Register2 values
            // are not read back into the form.
            string database = Globals.cAdoNet.SQLDBName, userName = "", password = "";
            ChooseType(ref format, ref database, ref server, ref jetPath, ref userName, ref password, ref failServer);
            // An empty Format means the user cancelled.
            return format.Length > 0;
        }

        private void SaveChoice()
        {
            bool isJet = m_IsJet.IsChecked == true;
            // A Jet choice, or SQL Server with a blank user name, leaves Register1 and Register2
            // empty, which ConnectString turns into Trusted_Connection=Yes; for example, server S,
            // database D and no user give a trusted login to D on S.
            bool hasLogin = !isJet && m_UserName.Text.Trim().Length > 0;
            Globals.cAdoNet.Register1 = hasLogin ? MELRADEXCrypto.Symmetric.TranslateTo(m_UserName.Text.Trim(), 1) : "";
            Globals.cAdoNet.Register2 = hasLogin ? MELRADEXCrypto.Symmetric.TranslateTo(m_Password.Password, 2) : "";
            // The server, failover partner and database are cleared for Jet, and the Jet path is
            // cleared for SQL Server, so only one kind of location stays stored.
            Globals.cAdoNet.SaveConnectionInfo("", isJet ? "" : m_SQLFailServer.Text.Trim(), isJet ? m_JetPath.Text.Trim() : "",
                isJet ? "" : m_SQLServer.Text.Trim(), isJet ? "" : m_SQLDBName.Text.Trim());
        }
    }
}
