using System.Globalization;

using Microsoft.Win32;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;



namespace HTMP3L {
	/// <summary>
	/// Provides anchor names of HTML elements so that
	/// HTML documents can refer to them.
	/// <para>
	/// The basic scheme is to return the specified initial title if
	/// it's a single uppercase letter (A-Z) or otherwise return a
	/// lowercase 'a' followed by a counter string.
	/// </para>
	/// </summary>
	public class AnchorNameProvider {
		//------------------------------
		/// <summary>
		/// Gets the anchor name given an initial.
		/// </summary>
		/// <param name="initial">The title's initial.</param>
		/// <returns>Anchor name ('A'-'Z' or 'a' + counter).</returns>
		public virtual string GetAnchorName(string initial) {
		  // The counter is incremented even when a letter is returned, so the numbered names skip
		  // those calls. For example "A", then "Rock" gives "A" and then "a2".
		  int counter = ++Counter;

		  // Only a single ASCII capital letter is used as the anchor name; lowercase, accented or
		  // longer initials get a numbered name instead.
		  if (initial.Length == 1) {
			char ch = initial[0];

			if (ch >= 'A' && ch <= 'Z')
			  return initial;
		  }

		  // The invariant format keeps the digits culture-independent inside HTML anchor names.
		  return 'a' + counter.ToString(
			NumberFormatInfo.InvariantInfo);
		}


		//------------------------------
		/// <summary>
		/// Counts the current number of anchors.
		/// </summary>
		protected int Counter = 0;
	}
}
