/*
 * Turns a typed question, a chosen slide type and one answer per line into a
 * UserSettings.CustomQuestion when Insert is clicked. The question is held in a public field.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using PelvoZo;

namespace QualeNo.Dialogs
{
    /// <summary>
    /// Interaction logic for InsertQuestionWindow.xaml: a question written during the show; customQuestion stays
    /// null when the window is cancelled.
    /// </summary>
    public partial class InsertQuestionWindow : Window
    {
        public UserSettings.CustomQuestion customQuestion;

        public InsertQuestionWindow()
        {
            InitializeComponent();
        }

        private void btnInsert_Click(object sender, RoutedEventArgs e)
        {
            // Blank or whitespace-only text makes the click do nothing: the window stays open and
            // customQuestion stays null.
            if (string.IsNullOrWhiteSpace(txtQuestion.Text))
            {
                return;
            }
            // Name and question text are both the trimmed text, and slideType is the Tag of the
            // selected type item. Answers are split by line, trimmed, and empty ones dropped, so
            // "A\r\n  \r\n B " gives ["A", "B"].
            customQuestion = new UserSettings.CustomQuestion
            {
                name = txtQuestion.Text.Trim(),
                questionText = txtQuestion.Text.Trim(),
                slideType = (string)((ComboBoxItem)cboType.SelectedItem).Tag,
                answers = txtAnswers.Text.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(a => a.Trim()).Where(a => a.Length > 0).ToList()
            };
            DialogResult = true;
        }
    }
}
