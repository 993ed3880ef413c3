using System;
using System.Text;

using Microsoft.Win32;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;

using System.Windows.Forms.Design;



namespace HTMP3L {
    /// <summary>
    /// Represents an acronym, i.e. a sequence of several alphabetic characters
    /// with no whitespace.
    /// </summary>
    public class Acronym {
		//------------------------------
		/// <summary>
		/// Gets the length (== number of characters) of this object.
		/// </summary>
		public int Length {
          get {
            return m_initials.Length;
			}
		}


		//------------------------------
		/// <summary>
		/// Creates an instance from the specified string considering extended formatting.
		/// </summary>
        public static Acronym Create(string s, bool isExtended) {
          if (isExtended) {
            //----------------------------
            //validate and format

            if (s == null)
              return null;

            // The buffer never needs more than c_maxLen letters, since a fifth letter makes Create
            // return null.
            StringBuilder sb = new StringBuilder(c_maxLen);
            int count = 0;
            bool isWhitespace = false;

			// Extended form: each letter must be followed by whitespace, or by one or more
			// letters/digits that are skipped, before the next counted letter. For example "Red
			// Hot Chili" yields "RHC".
			foreach (char ch in s) {
              // After a counted letter, the following letters and digits belong to the same word
              // and are not counted; the next whitespace ends that word.
              if (isWhitespace) {
                if (Char.IsWhiteSpace(ch))
                  isWhitespace = false;
                else if (! Char.IsLetterOrDigit(ch))
                  return null;

              } else if (Char.IsLetter(ch)) {
                //letter: append/count, block whitespace

                if (count >= c_maxLen)
                  return null;

                sb.Append(ch);
                count++;
                isWhitespace = true;

              } else if (! Char.IsWhiteSpace(ch))
                //not a leading whitespace/letter
                return null;
			}

			// Fewer than three initials, including an empty or all-whitespace string, is not an
			// acronym.
			if (count < c_minLen)
              return null;

            // Only the collected initials are kept, so the Acronym never holds the whitespace or
            // the rest of each word.
            s = sb.ToString();
		
  		  } else if (! IsAcronym(s)) {
            //invalid acronym

            return null;
		  }

		  //----------------------------
		  //create and return

		  return new Acronym(s);
		}


		//------------------------------
		/// <summary>
		/// Determines whether the specified string is an acronym
		/// ignoring extended formatting, i.e. whether it's a simple sequence
		/// of several (i.e. 3 or 4) letters.
		/// </summary>
		public static bool IsAcronym(string s) {
		  // A null string, a length outside 3 to 4, or any non-letter makes this false.
		  if (s != null) {
		    int n = s.Length;
		    if (n >= c_minLen && n <= c_maxLen) {
			  for (int i=0; i<n; i++) {
				if (! Char.IsLetter(s, i))
				  return false;
			  }

			  return true;
			}
		  }

		  return false;
		}


		//------------------------------
		/// <summary>
		/// Attempts to match this acronym to the specified string.
		/// <para>
		/// The matching starts from the position of the specified start index.
		/// Whether extended formatting or the simple formatting is used depends
		/// on the specified flag.
		/// </para>
		/// <para>
		/// The length of the matching part of the string
		/// (including whitespace) is returned if this object and the
		/// string are considered equal, whereas
		/// the returned value is -1 if they're not equal.
		/// </para>
		/// <para>
        /// The value returned for an empty (i.e. zero-length string)
		/// is 0 unless this object is at least 3 characters long.
		/// </para>
		/// </summary>
		public int Matches(string s, bool isExtended, int start) {
		  //validate args

          if (s == null)
            throw new ArgumentNullException("s");

          int n = s.Length;

		  // start may equal n, so matching can begin at the end of the string; the result is then
		  // -1 unless the acronym is empty.
		  if (start < 0 || start > n)
			throw new ArgumentOutOfRangeException("start", start, null);

		  //loop and look for deviations

		  int l = m_initials.Length;
          int i;

          // Extended matching compares only the first letter of each word against the initials,
          // case-sensitively, and skips the rest of each word.
          if (isExtended) {
			int j = 0;
			bool isWhitespace = false;
		    for (i=start; i<n; i++) {
			  char ch = s[i];

              if (isWhitespace) {
			    if (Char.IsWhiteSpace(ch)) {
				  // A whitespace after the last initial's word ends the match; the returned length
				  // leaves out that whitespace.
				  if (j == l)
				    //tail whitespace reached okay
				    return i - start;

				  isWhitespace = false;

			    } else if (! Char.IsLetterOrDigit(ch))
			      //not a whitespace or letter/digit
				  return -1;

              } else if (ch == m_initials[j]) {
				//init character match: block whitespace
			    j++;
				isWhitespace = true;

			  } else if (! Char.IsWhiteSpace(ch))
			    //init character mismatch
				return -1;
		    }

			// The end of the string is also a valid end of the match, provided all initials were
			// seen.
			if (j != l)
		      //too short
		      return -1;

		    return i - start;

          } else {
            // Simple matching needs the exact initials followed by whitespace or by the end of the
            // string. For example "ABC" matches "ABC DEF" at 0 with result 3, but not "ABCD".
            int end = start + l;

            if (end <= n) {
              for (i=0; i<l; i++) {
			    if (s[start + i] != m_initials[i])
			      return -1;
              }

			  if (end >= n || Char.IsWhiteSpace(s, end))
			    return l;
            }
          }

		  //------------------------------
		  //return -1 (fell through)

		  return -1;
		}


		//------------------------------
		//implementation

		private Acronym(string initials) {
		  m_initials = initials;
		}


		//------------------------------
		private const int c_minLen = 3;
		private const int c_maxLen = 4;

		
		private readonly string m_initials;
	}
}
