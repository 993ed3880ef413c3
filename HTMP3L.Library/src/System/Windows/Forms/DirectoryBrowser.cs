using System.ComponentModel;
using Microsoft.Win32;
using System.Security.Permissions;
using System.Windows.Forms.Design;



namespace System.Windows.Forms {
	/// <summary>
	/// Provides a directory browser dialog.
	/// </summary>
    public sealed class DirectoryBrowser : FolderNameEditor {
	  //------------------------------
	  /// <summary>
	  /// This class is static, so no instances are allowed.
	  /// </summary>
	  private DirectoryBrowser() {}


      //------------------------------
      /// <summary>
      /// Opens the directory browser without description and returns the directory.
      /// </summary>
      public static string Show() {
        return Show(null, null);
      }


      /// <summary>
      /// Opens the directory browser with the specified description
      /// and returns the directory.
      /// </summary>
      public static string Show(string description) {
        return Show(null, description);
      }


      /// <summary>
      /// Opens the directory browser for the specified window without description
      /// and returns the directory.
      /// </summary>
      public static string Show(IWin32Window owner) {
        return Show(owner, null);
      }


      /// <summary>
      /// Opens the directory browser for the specified window
      /// with the specified description and returns the directory.
      /// </summary>
      public static string Show(IWin32Window owner, string description) {
        FolderBrowser browser = new FolderBrowser();

        browser.Description = description;
        // The dialog result is ignored; a cancelled dialog is detected by an empty path below.
        browser.ShowDialog(owner);

        string dir = browser.DirectoryPath;

        browser.Dispose();

        // An empty path, from cancel or no choice, is returned as null.
        return (dir.Length > 0) ? dir : null;
      }
    }
}
