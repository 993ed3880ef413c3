using System.Reflection;
using System.Collections;

using Microsoft.Win32;
using System.Security.Permissions;
using System.Windows.Forms;



namespace HTMP3L {
	/// <summary>
	/// Represents a readonly unordered collection of <c>DiscTrackNumber</c> objects.
	/// They're tracked by bits.
	/// </summary>
	public class DiscTrackNumberSet {
		//------------------------------
		/// <summary>
		/// Gets the number of <c>DiscTrackNumber</c> objects in this collection.
		/// </summary>
		public int Count {
		  get {
			return m_count;
		  }
		}


		//------------------------------
		/// <summary>
		/// Adds the specified number instance.
		/// </summary>
		/// <param name="number">A disc/track number.</param>
		/// <returns>True if the number was defined and not yet contained.</returns>
		public bool Add(DiscTrackNumber number) {
		  bool added;

		  if (number.IsDefined) {
			int trackNr = number.TrackNumber;
			int ix, max;

			int discNr = number.DiscNumber;

			if (discNr == 0) {
			  // Tracks without a disc use bits 0 to 98. Tracks on discs use disc*99 + track-1,
			  // from 99 for disc 1 track 1 up to 989 for disc 9 track 99.
			  ix = trackNr - 1;
			  max = DiscTrackNumber.MaxTrackNumber;

			  if (m_lastTrackNr < trackNr)
				m_lastTrackNr = trackNr;
			} else {
			  ix = discNr * DiscTrackNumber.MaxTrackNumber + trackNr - 1;
			  // The array starts at 99 bits while only numbers without a disc were added, and grows
			  // to 990 bits with the first disc number.
			  max = (DiscTrackNumber.MaxDiscNumber + 1) * DiscTrackNumber.MaxTrackNumber;

			  if (m_lastTrackNrs == null)
				m_lastTrackNrs = new byte[DiscTrackNumber.MaxDiscNumber];

			  if (m_lastTrackNrs[discNr - 1] < trackNr)
				m_lastTrackNrs[discNr - 1] = (byte) trackNr;
			}

			//----------------------------
			if (m_bits == null)
			  m_bits = new BitArray(max);
			else if (m_bits.Length < max)
			  m_bits.Length = max;

			// A duplicate number leaves the set and Count unchanged and returns false.
			added = (! m_bits[ix]);

			if (added) {
			  m_bits[ix] = true;
			  m_count++;
			}
		  } else
			added = false;

		  return added;
		}


		//------------------------------
		/// <summary>
		/// Gets the last track number for the specified disc number.
		/// </summary>
		public int GetLastTrackNumber(int discNr) {
		  if (discNr == 0)
			return m_lastTrackNr;

		  if (m_lastTrackNrs == null)
			return 0;

		  // discNr must be 0 to 9. Other values throw from the array access.
		  return m_lastTrackNrs[discNr - 1];
		}


		//------------------------------
		/// <summary>
		/// Bit <c>BitArray</c> with a boolean element for each possible
		/// track number.
		///
		/// The array always holds <c>false</c> for non-defined disc/track numbers.
		/// </summary>
		private BitArray m_bits;


		/// <summary>
		/// Holds the largest track number without a disc number.
		/// </summary>
		private int m_lastTrackNr;


		/// <summary>
		/// Holds the largest track number for each possible disc number
		/// (D1 - D9); created at first used. May contain zero elements
		/// that indicate no tracks.
		/// </summary>
		private byte[] m_lastTrackNrs;


		/// <summary>
		/// Holds the number of distinct track numbers added.
		/// </summary>
		private int m_count = 0;
	}
}
