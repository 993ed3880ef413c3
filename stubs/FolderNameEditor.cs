// Stand-in for System.Design's FolderNameEditor, holding only what DirectoryBrowser uses of it.
// Mono's FolderNameEditor.FolderBrowser.ShowDialog throws NotImplementedException, so this one
// hands the work on to Windows Forms' FolderBrowserDialog, which works under Mono.
using System.ComponentModel;

namespace System.Windows.Forms.Design {
	public class FolderNameEditor {
		protected sealed class FolderBrowser : Component {
			public string Description;

			/// <summary>
			/// The chosen folder, or an empty string when none was chosen.
			/// </summary>
			public string DirectoryPath = string.Empty;

			public DialogResult ShowDialog(IWin32Window owner) {
				using (FolderBrowserDialog dialog = new FolderBrowserDialog()) {
					dialog.Description = Description;
					DialogResult result = dialog.ShowDialog(owner);
					if (result == DialogResult.OK)
						DirectoryPath = dialog.SelectedPath;
					return result;
				}
			}
		}
	}
}
