/*
 * Shows a modal message with one button for each option and reports the choice back through the
 * PromptData that described it. Callers fill in a PromptData, or use ShowMessage, and call its
 * ShowDialog. After the window closes, they read Result and SuppressState from that same object.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using BelriDex.UserInterface.Behaviors;

namespace BelriDex.Dialogs
{
    /// <summary> The option a message box was answered with: its index, Yes and No for a yes/no box. </summary>
    public enum TWMessageBoxResult
    {
        /// <summary>
        /// Stays in Result when the window closes without an option being pressed.
        /// </summary>
        None = -1,
        /// <summary>
        /// Option_Click casts the index of the pressed button to this type, so Yes and No match the
        /// order that MakeYesNo sets. A third option gives the unnamed value 2.
        /// </summary>
        Yes = 0,
        No = 1
    }

    /// <summary>
    /// Interaction logic for MessageBoxWindow.xaml: a message with one button per option.
    /// </summary>
    public partial class MessageBoxWindow : Window
    {
        public class PromptData
        {
            public string Title;
            public string Prompt;
            public List<string> Options = new List<string> { Translations.Ok };
            public bool ShowSuppress;
            public bool SuppressState;
            public bool TopMost;
            public TWMessageBoxResult Result = TWMessageBoxResult.None;
            /// <summary>
            /// Runs after Prompt has been written into the same TextBlock, so it can add to that
            /// text or replace it.
            /// </summary>
            internal Action<TextBlock> BuildContent;

            public static PromptData Create(string title, string prompt)
            {
                return new PromptData { Title = title, Prompt = prompt };
            }

            public void MakeYesNo()
            {
                Options = new List<string> { Translations.Yes, Translations.No };
            }

            public void ShowDialog()
            {
                new MessageBoxWindow(this).ShowDialog();
            }
        }

        private PromptData data;

        public static void ShowMessage(string message, string title)
        {
            PromptData.Create(title, message).ShowDialog();
        }

        public static void ShowMessage(Action<TextBlock> buildContent, string title)
        {
            PromptData data = PromptData.Create(title, null);
            data.BuildContent = buildContent;
            data.ShowDialog();
        }

        public static void Link_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // Opens the link with the shell's default handler and marks the navigation handled, so
            // the control that hosts the link does not follow it itself.
            Process.Start(e.Uri.AbsoluteUri);
            e.Handled = true;
        }

        private MessageBoxWindow(PromptData data)
        {
            InitializeComponent();
            this.data = data;
            WindowBehavior.TrySetOwner(this);

            Title = data.Title;
            Topmost = data.TopMost;
            txtPrompt.Text = data.Prompt;
            data.BuildContent?.Invoke(txtPrompt);
            chkSuppress.Visibility = data.ShowSuppress ? Visibility.Visible : Visibility.Collapsed;
            chkSuppress.IsChecked = data.SuppressState;
            for (int i = 0; i < data.Options.Count; i++)
            {
                // The index in Tag becomes Result, and the first option answers the Enter key.
                Button button = new Button { Content = data.Options[i], Tag = i, MinWidth = 75, Margin = new Thickness(5, 0, 0, 0), IsDefault = i == 0 };
                button.Click += Option_Click;
                pnlOptions.Children.Add(button);
            }
        }

        private void Option_Click(object sender, RoutedEventArgs e)
        {
            data.Result = (TWMessageBoxResult)(int)((Button)sender).Tag;
            // Only a pressed option stores the checkbox state; closing the window any other way
            // keeps the earlier SuppressState.
            data.SuppressState = chkSuppress.IsChecked == true;
            Close();
        }
    }
}
