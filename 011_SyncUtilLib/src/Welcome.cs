// The progress window of a database upgrade or copy: shows the step in progress, lets the user
// cancel, and closes when the background task reports that it is done.
using System.Windows;
using System.Windows.Controls;

namespace SyncUtilLib
{
    using MELRADEXMsgManager4 = global::MELRADEXMsgManager4.MELRADEXMsgManager4;

    internal class Welcome : Window
    {
        private readonly TextBlock m_Message = new TextBlock { TextWrapping = TextWrapping.Wrap, Margin = new Thickness(12), MinHeight = 60 };

        public Welcome()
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

        /// <summary>The step in progress; may be set from the worker thread.</summary>
        public string WelcomeMessage
        {
            set => SetMessage(value);
        }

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
}
