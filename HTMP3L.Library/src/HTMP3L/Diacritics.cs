using System;
using System.Text;

using Microsoft.Win32;
using System.Security.Permissions;
using System.Windows.Forms;



namespace HTMP3L {
	/// <summary>
	/// Normalizes diacritic chars (with german convention).
	/// </summary>
	public sealed class Diacritics {
		//------------------------------
		/// <summary>
		/// This class' entire interface is static
		/// so that no instances are allowed.
		/// </summary>
		private Diacritics() {}


		//------------------------------
		/// <summary>
		/// Normalizes a char considering std German conventions.
		/// </summary>
		/// <param name="src">Source char.</param>
		/// <param name="dest">Destination string.</param>
		/// <returns>True if <i>src</i> is a char with a German convention.</returns>
		public static bool Normalize(char src, out string dest, bool ungermanize) {
		  // This is set when src is one of the German characters, i.e. its table entry has the
		  // high bit set.
		  bool isGerman;

		  // Only characters from U+00C0 to U+017E are looked up. All others are copied unchanged
		  // and return false.
		  if (src >= c_firstChar && src <= c_lastChar) {
			int i = c_naturalIndexes[src - c_firstChar];

			// The high bit flags a German character. With ungermanize set, its German spelling
			// from c_ungermanizedDests replaces the natural form.
			if ((i & ~c_naturalIndexMask) != 0) {
			  if (ungermanize) {
				// c_germanizedSrcs and c_ungermanizedDests must stay in the same order, since the
				// index of one selects the other.
				dest = c_ungermanizedDests[
				  c_germanizedSrcs.IndexOf(src)];

				return true;
			  }

			  isGerman = true;
			} else
			  isGerman = false;

			// A zero index after masking means there is no plain form, so the character itself is
			// returned below.
			if ((i &= c_naturalIndexMask) != 0) {
		      dest = c_naturalDests[i];
		      // The return value reports the German flag, not whether any replacement took place.
		      return isGerman;
			}

		  } else
			isGerman = false;

		  dest = src.ToString();

		  return isGerman;
		}


		/// <summary>
		/// Normalizes a string considering std German conventions.
		/// <para>
		/// If there's no German diacritics assignment then <i>ungermanizedDest</i>
		/// equals <i>naturalDest</i>.
		/// </para>
		/// </summary>
		/// <param name="src">Source string.</param>
		/// <param name="naturalDest">Destination string.</param>
		/// <param name="ungermanizedDest">Destination string, i.e. <c>null</c>
		/// for a null source or the german convention's ungermanized equivalent.</param>
		/// <returns>True if any char in <i>src</i> was assigned
		/// by not-<i>ungermanize</i>d <c>Normalize</c>.</returns>
		public static bool Normalize(string src, out string naturalDest,
		  out string ungermanizedDest) {

		  if (src == null) {
			naturalDest = ungermanizedDest = null;
			return false;
		  }

          // Natural output is at least as long as the source, because each character yields one or
          // more chars.
          StringBuilder nSB = new StringBuilder(src.Length);
          StringBuilder uSB = null;

		  foreach (char srcCh in src) {
            string dest;

            // The ungermanized builder is only created at the first German character, seeded with
            // the natural output so far. Before that point both outputs are identical.
            if (Normalize(srcCh, out dest, false)) {
			  if (uSB == null)
			    uSB = new StringBuilder(nSB.ToString());
            }

            nSB.Append(dest);

            if (uSB != null) {
              Normalize(srcCh, out dest, true);
              uSB.Append(dest);
		    }
		  }

		  string natDest = nSB.ToString();
		  bool assigned = (uSB != null);

		  // When no German character occurs, both outputs are the same string instance.
		  ungermanizedDest = assigned ? uSB.ToString() : natDest;
		  naturalDest = natDest;

		  return assigned;
		}


		//------------------------------
		/// <summary>
		/// Attempts to match a normalized string to the specified string.
		/// </summary>
		/// <param name="normalized">Normalized string to match with.</param>
		/// <param name="s">String to be matched with.</param>
		/// <param name="start">Matching start (index).</param>
		/// <param name="ungermanize">True if matching should consider un-germanization.</param>
		/// <returns>The length of matching subset starting from the specified index
		/// or -1 if the two strings don't match.</returns>
		/// <remarks>
		/// This method does case insensitive matching.
		/// </remarks>
		public static int MatchNormalized(string normalized, string s, int start, bool ungermanize) {
		  //validate args

          if (normalized == null)
			throw new ArgumentNullException("normalized");

		  if (s == null)
            throw new ArgumentNullException("s");

		  int n = s.Length;

		  if (start < 0 || start > n)
			throw new ArgumentOutOfRangeException("start", start, null);

		  //loop through char of this normalized string and compare them
		  //(multiple) normalization of the specified string's char

		  int countOfAcc = 0;
		  // accentsLeft counts the chars still unconsumed from the current expansion of one source
		  // character, e.g. 2 for "ae".
		  int accentsLeft = 0;
          string nString = null;
          int pos = start;

		  foreach (char ch in normalized) {
            if (accentsLeft == 0) {
			  // normalized still has characters but s is exhausted, so there is no match.
			  if (pos == n)
			    return -1;

              Normalize(s[pos++], out nString, ungermanize);
              accentsLeft = countOfAcc = nString.Length;
			}

            // Comparison is case-insensitive per char through ToUpper in the current culture.
            if (Char.ToUpper(ch) != Char.ToUpper(nString[countOfAcc - accentsLeft]))
			  return -1;

            accentsLeft--;
		  }

          // The result counts source characters consumed, not normalized chars. If normalized ends
          // in the middle of an expansion, the partly consumed source character still counts.
          return pos - start;
		}


		//------------------------------
		/// <summary>
		/// The first char covered by this normalizer.
		/// </summary>
		private const char c_firstChar = '\u00c0';


		/// <summary>
		/// The last char covered by this normalizer.
		/// </summary>
		private const char c_lastChar = '\u017e';


		/// <summary>
		/// Bit mask for the indexes in c_naturalDests
		/// so that the highest bit (i.e. B7) marks a germanized char.
		/// </summary>
		private const byte c_naturalIndexMask = 0x7f;


		/// <summary>
		/// The germanized chars.
		/// </summary>
		private const string c_germanizedSrcs = "\u00df\u00c4\u00d6\u00dc\u00e4\u00f6\u00fc";


		/// <summary>
		/// String as destinations.
		/// </summary>
		private static readonly string[] c_naturalDests = {
		  null,
		  "A", "a", "Ae", "ae",
		  "C", "c", "D", "d", "E",
		  "e", "G", "g", "H", "h",
		  "I", "i", "Ij", "ij", "J",
		  "j", "K", "k", "L", "l",
		  "N", "n", "'n", "O", "o",
		  "Oe", "oe", "R", "r", "S",
		  "s", "T", "t", "U", "u",
		  "W", "w", "Y", "y", "Z", "z"
		};


		/// <summary>
		/// Indexes (and optional highest bits).
		/// </summary>
		private static readonly byte[] c_naturalIndexes = {
	      0x01, 0x01, 0x01, 0x01, 0x81,
		  0x01, 0x03, 0x05, 0x09, 0x09,
		  0x09, 0x09, 0x0f, 0x0f, 0x0f,
		  0x0f, 0x00, 0x19, 0x1c, 0x1c,
		  0x1c, 0x1c, 0x9c, 0x00, 0x1c,
		  0x26, 0x26, 0x26, 0xa6, 0x2a,
		  0x00, 0x80, 0x02, 0x02, 0x02,
		  0x02, 0x82, 0x02, 0x04, 0x06,
		  0x0a, 0x0a, 0x0a, 0x0a, 0x10,
		  0x10, 0x10, 0x10, 0x00, 0x1a,
		  0x1d, 0x1d, 0x1d, 0x1d, 0x9d,
		  0x00, 0x1d, 0x27, 0x27, 0x27,
		  0xa7, 0x2b, 0x00, 0x2b, 0x01,
		  0x02, 0x01, 0x02, 0x01, 0x02,
		  0x05, 0x06, 0x05, 0x06, 0x05,
		  0x06, 0x05, 0x06, 0x07, 0x08,
		  0x07, 0x08, 0x09, 0x0a, 0x09,
		  0x0a, 0x09, 0x0a, 0x09, 0x0a,
		  0x09, 0x0a, 0x0b, 0x0c, 0x0b,
		  0x0c, 0x0b, 0x0c, 0x0b, 0x0c,
		  0x0d, 0x0e, 0x0d, 0x0e, 0x0f,
		  0x10, 0x0f, 0x10, 0x0f, 0x10,
		  0x0f, 0x10, 0x0f, 0x10, 0x11,
		  0x12, 0x13, 0x14, 0x15, 0x16,
          0x00, 0x17, 0x18, 0x17, 0x18,
		  0x17, 0x18, 0x17, 0x18, 0x17,
		  0x18, 0x19, 0x1a, 0x19, 0x1a,
		  0x19, 0x1a, 0x1b, 0x00, 0x00,
		  0x1c, 0x1d, 0x1c, 0x1d, 0x1c,
		  0x1d, 0x1e, 0x1f, 0x20, 0x21,
		  0x20, 0x21, 0x20, 0x21, 0x22,
		  0x23, 0x22, 0x23, 0x22, 0x23,
		  0x22, 0x23, 0x24, 0x25, 0x24,
		  0x25, 0x24, 0x25, 0x26, 0x27,
		  0x26, 0x27, 0x26, 0x27, 0x26,
		  0x27, 0x26, 0x27, 0x26, 0x27,
		  0x28, 0x29, 0x2a, 0x2b, 0x2a,
		  0x2c, 0x2d, 0x2c, 0x2d, 0x2c,
		  0x2d
		};


		/// <summary>
		/// German sequences for un-germanized diacritics.
		/// </summary>
        private static readonly string[] c_ungermanizedDests = {
		  "ss", "Ae", "Oe", "Ue", "ae", "oe", "ue"
		};
    }
}
