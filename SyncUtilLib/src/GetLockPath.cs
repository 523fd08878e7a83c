// Asks for the shared folder that holds the lock files of a SQL Server database's jobs, and
// stores it as the LockFolder control value.
using System.Windows;
using System.Windows.Controls;

namespace SyncUtilLib
{
    /// <summary>
    /// GetLockFolder casts the base's Window back to GetLockPathWindow, so the window handed to the
    /// base constructor must be of that type.
    /// </summary>
    internal class GetLockPath : UtilDialog
    {
        public GetLockPath() : base(new GetLockPathWindow())
        {
        }

        public void GetLockFolder(SyncDBLib.SyncDBAccess DBAccess) => ((GetLockPathWindow)Window).GetLockFolder(DBAccess);
    }

    internal class GetLockPathWindow : Window
    {
        private readonly TextBox m_Folder = new TextBox { Margin = new Thickness(12, 0, 12, 0) };

        public GetLockPathWindow()
        {
            Title = "LockFolder";
            Width = 480;
            SizeToContent = SizeToContent.Height;
            var ok = new Button { Content = "OK", Width = 90, Margin = new Thickness(12), HorizontalAlignment = HorizontalAlignment.Right, IsDefault = true };
            // OK gives a true result only when the trimmed folder text is non-empty; blank or
            // spaces-only text sets DialogResult to false, which also closes the dialog, so
            // nothing is saved.
            ok.Click += (sender, e) => DialogResult = m_Folder.Text.Trim().Length > 0;
            var panel = new StackPanel();
            panel.Children.Add(new Label { Content = "LockFolder", Margin = new Thickness(8, 8, 8, 0) });
            panel.Children.Add(m_Folder);
            panel.Children.Add(ok);
            Content = panel;
        }

        public void GetLockFolder(SyncDBLib.SyncDBAccess DBAccess)
        {
            // The box starts with the LockFolder value already stored, so OK with no edits writes
            // the same value back.
            m_Folder.Text = DBAccess.ControlValueGet("LockFolder", "");
            if (ShowDialog() == true)
            {
                // original is passed by ref because ControlValueSet requires it, and its value
                // afterwards is not used; only the trimmed text is stored.
                string original = "";
                DBAccess.ControlValueSet("LockFolder", m_Folder.Text.Trim(), ref original, "");
            }
        }
    }
}
