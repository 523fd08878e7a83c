// The progress window of a database upgrade or copy: shows the step in progress, lets the user
// cancel, and closes when the background task reports that it is done. Welcome holds its WPF
// window only as an object, so that the code that names it loads where WPF can't.
using System.Windows;
using System.Windows.Controls;

namespace SyncUtilLib
{
    using MELRADEXMsgManager4 = global::MELRADEXMsgManager4.MELRADEXMsgManager4;

    internal class Welcome : UtilDialog
    {
        public Welcome() : base(new WelcomeWindow())
        {
        }

        public string WelcomeMessage
        {
            set => SetMessage(value);
        }

        public void SetMessage(string Message) => ((WelcomeWindow)Window).SetMessage(Message);

        public void SetTaskComplete(bool Success) => ((WelcomeWindow)Window).SetTaskComplete(Success);
    }

    internal class WelcomeWindow : Window
    {
        private readonly TextBlock m_Message = new TextBlock { TextWrapping = TextWrapping.Wrap, Margin = new Thickness(12), MinHeight = 60 };

        public WelcomeWindow()
        {
            Title = MELRADEXMsgManager4.cMELRADEX.ProductName;
            Width = 480;
            SizeToContent = SizeToContent.Height;
            var cancel = new Button { Content = "Cancel", Width = 90, Margin = new Thickness(12), HorizontalAlignment = HorizontalAlignment.Right };
            cancel.Click += (sender, e) => Globals.CancelRequested = true;
            var panel = new StackPanel();
            panel.Children.Add(m_Message);
            panel.Children.Add(cancel);
            Content = panel;
        }

        /// <summary>Shows the step in progress; may be called from the worker thread.</summary>
        public void SetMessage(string Message)
        {
            Dispatcher.Invoke(() => m_Message.Text = Message);
        }

        /// <summary>Closes the window, with Success as its dialog result.</summary>
        public void SetTaskComplete(bool Success)
        {
            Dispatcher.Invoke(() =>
            {
                if (IsVisible)
                {
                    DialogResult = Success;
                }
            });
        }
    }

    /// <summary>A dialog of this library, holding its WPF window as an object.</summary>
    internal abstract class UtilDialog
    {
        internal readonly object Window;

        protected UtilDialog(object Window)
        {
            this.Window = Window;
        }

        public bool? ShowDialog() => ((System.Windows.Window)Window).ShowDialog();

        public void Close() => ((System.Windows.Window)Window).Close();
    }
}
