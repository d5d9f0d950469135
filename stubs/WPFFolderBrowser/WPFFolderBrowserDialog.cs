// Stand-in for the WPFFolderBrowser package (not served here): hands on to the framework's folder dialog.
using System.Windows.Forms;

namespace WPFFolderBrowser
{
    public class WPFFolderBrowserDialog
    {
        public string Title { get; set; } = "";

        /// <summary>The chosen folder.</summary>
        public string FileName { get; set; } = "";

        public bool? ShowDialog()
        {
            using (var dialog = new FolderBrowserDialog { Description = Title, SelectedPath = FileName })
            {
                if (dialog.ShowDialog() != DialogResult.OK) return false;
                FileName = dialog.SelectedPath;
                return true;
            }
        }
    }
}
