using System;

using Microsoft.Win32;
using System.Security.Permissions;
using System.Windows.Forms;



namespace HTMP3L {
	/// <summary>
	/// Provides arguments for handlers of the <see cref="HTMLOptionSet.OptionChanged"/>
	/// event.
	/// </summary>
	public class HTMLOptionEventArgs : EventArgs {
		//------------------------------
		/// <summary>
		/// Initializes a new instance with the specified option.
		/// </summary>
		public HTMLOptionEventArgs(HTMLOption option) {
		  m_option = option;
		}


		//------------------------------
		/// <summary>
		/// Gets the option in this event arguments.
		/// </summary>
		public HTMLOption Option {
          get {
			return m_option;
          }
		}


		//------------------------------
		private readonly HTMLOption m_option;
	}
}
