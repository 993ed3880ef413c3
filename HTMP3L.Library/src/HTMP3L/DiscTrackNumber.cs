using System;
using System.Runtime.InteropServices;

using System.Drawing;
using Microsoft.Win32;
using System.Security.Permissions;
using System.Windows.Forms;



namespace HTMP3L {
	/// <summary>
	/// Represents a track number consisting of a disc number and a track number.
	/// </summary>
	[StructLayout(LayoutKind.Explicit, Size = 4)]
	public struct DiscTrackNumber : IComparable {
	  //------------------------------
	  /// <summary>
	  /// Gets the biggest possible disc number.
	  /// </summary>
	  public const int MaxDiscNumber = 9;


	  /// <summary>
	  /// Gets the biggest possible track number.
	  /// </summary>
	  public const int MaxTrackNumber = 99;


	  //------------------------------
	  /// <summary>
	  /// Initializes a new instance from with a track number with no disc number.
	  /// </summary>
	  public DiscTrackNumber(int trackNr) :
		this(0, trackNr) {}


	  /// <summary>
	  /// Initializes a new instance from with a disc number and a track number.
	  /// </summary>
	  public DiscTrackNumber(int discNr, int trackNr) {
		// Disc 0 means "no disc", and then track 0, the empty value, is allowed. A real disc
		// requires track 1 or higher.
		if (discNr < 0 || discNr > MaxDiscNumber)
		  throw new ArgumentOutOfRangeException("discNr", discNr, null);

		if (trackNr < ((discNr == 0) ? 0 : 1) || trackNr > MaxTrackNumber)
		  throw new ArgumentOutOfRangeException("trackNr", trackNr, null);

		// m_whole overlaps all other fields, so it is zeroed first; the byte and short writes then
		// fill in its parts.
		m_whole = 0;
		m_trackNr = (byte) trackNr;
		m_discNr = (byte) discNr;
		m_dead = 0;
	  }


	  /// <summary>
	  /// Initializes a new instance with the specified string.
	  /// </summary>
	  /// <exception cref="ArgumentException">
	  /// <i>value</i> is not an empty string nor <c>"dead"</c> and it
	  /// doesn't contain a valid (i.e. 1-99) or discnumber-prefixed track number.
	  /// </exception>
	  public DiscTrackNumber(string value) {
		// A null or empty string gives the empty instance.
		int trackNr = 0, discNr = 0, dead = 0;
		int len = (value == null) ? 0 : value.Length;

		if (len != 0) {
		  // The match against "dead" is ordinal and case-sensitive.
		  if (String.Equals(c_deadString, value)) {
			dead = -1;
		  } else {
			// The accepted forms are "T", "TT" and "DTT". For example, "312" is disc 3, track 12.
			if (len > 3)
			  throw new ArgumentException(null, "value");

			int i;

			if (len == 3) {
			  // A non-digit gives -90 and is rejected by the range check below.
			  discNr = CharToDigit(value, 0);

			  if (discNr <= 0 || discNr > MaxDiscNumber)
				throw new ArgumentException(null, "value");

			  i = 1;
			} else
			  i = 0;

			// A non-digit anywhere makes trackNr negative, e.g. "9x" gives 9*10-90, which fails
			// the check below.
			trackNr = CharToDigit(value, i);

			if (i + 1 < value.Length)
				trackNr = trackNr * 10 + CharToDigit(value, i + 1);

			if (trackNr <= 0 || trackNr > MaxTrackNumber)
			  throw new ArgumentException(null, "value");
		  }
		}

		//----------------------------
		//assign

		m_whole = 0;
		m_trackNr = (byte) trackNr;
		m_discNr = (byte) discNr;
		// Dead is -1, so all bits of the upper half of m_whole are set and m_whole is negative.
		// Dead instances therefore sort before all others in CompareTo.
		m_dead = (short) dead;
	  }


	  //------------------------------
	  /// <summary>
	  /// Gets a special instance representing a dead track.
	  /// </summary>
	  public static DiscTrackNumber Dead {
		get {
		  return new DiscTrackNumber(true);
		}
	  }


	  /// <summary>
	  /// Gets the disc number.
	  /// </summary>
	  public int DiscNumber {
		get {
		  return m_discNr;
		}
	  }


	  /// <summary>
	  /// Gets an empty instance.
	  /// </summary>
	  public static DiscTrackNumber Empty {
		get {
		  return new DiscTrackNumber();
		}
	  }


	  /// <summary>
	  /// Determines whether this instance represents a dead track.
	  /// </summary>
	  public bool IsDead {
		get {
		  return (m_dead != 0);
		}
	  }


	  /// <summary>
	  /// Determines whether this instance is a defined track number
	  /// i.e. not an empty instance.
	  /// </summary>
	  public bool IsDefined {
		get {
		  // Dead and empty instances both have track 0, so neither is defined.
		  return (m_trackNr != 0);
		}
	  }


	  /// <summary>
	  /// Determines whether this instance is empty.
	  /// </summary>
	  public bool IsEmpty {
		get {
		  // Only the empty instance has m_whole 0; a dead one does not.
		  return (m_whole == 0);
		}
	  }


	  /// <summary>
	  /// Gets the track number.
	  /// </summary>
	  public int TrackNumber {
		get {
		  return m_trackNr;
		}
	  }


	  //------------------------------
	  /// <summary>
	  /// Compares this instance with the specified object and
	  /// returns an indication of their relative values.
	  /// </summary>
	  public int CompareTo(object value) {
        if (value == null)
          return 1;

		if (! (value is DiscTrackNumber))
		  throw new ArgumentException(null, "value");

		// The order follows m_whole: dead first, then empty, then by disc and track. Because byte
		// order is little-endian, disc 1 track 2 (0x0102) sorts after disc 0 track 99 (0x0063).
		return m_whole.CompareTo(((DiscTrackNumber) value).m_whole);
	  }


	  //------------------------------
	  /// <summary>
	  /// Returns the string representation of this instance.
	  /// </summary>
	  public override string ToString() {
		int trackNr = m_trackNr;
		string s;

		if (trackNr == 0)
		  s = (m_whole == 0) ? string.Empty : c_deadString;
		else {
		  // The track is always written with two digits, e.g. 5 gives "05", and with a disc 3 the
		  // result is "305". This round-trips through the string constructor.
		  s = new string(new char[]{(char) (trackNr / 10 + '0'),
				(char) (trackNr % 10 + '0')});

		  int discNr = m_discNr;

		  if (discNr != 0)
			s = ((char) (discNr + '0')) + s;
		}

		return s;
	  }


	  //------------------------------
      /// <summary>
      /// Initializes a new instance with a special status,
      /// i.e. either empty (false) or dead (true).
      /// </summary>
      private DiscTrackNumber(bool isDead) {
        m_whole = 0;
        m_trackNr = 0;
		m_discNr = 0;
		m_dead = (short) (isDead ? -1 : 0);
      }


	  /// <summary>
	  /// Converts the digit in the specified string at the specified
	  /// position into an integral number ('0'-'9' -> 0-9).
	  /// </summary>
	  /// <param name="s">String which contains a digit.</param>
	  /// <param name="index">Index of the digit in
	  /// the string.</param>
	  /// <returns>Integral number (0-9) for digit chars,
	  /// -90 for other chars.</returns>
	  private static int CharToDigit(string s, int index) {
		// Characters below '0' give negative n and are mapped to -90 like any other non-digit.
		int n = s[index] - '0';

		return ((n < 0 || n > 9) ? -90 : n);
	  }


	  //------------------------------
	  /// <summary>
	  /// Stores the whole structure as an integral number in memory.
	  /// </summary>
	  [FieldOffset(0)]
	  private readonly int m_whole;


	  /// <summary>
	  /// Stores a track number in memory.
	  /// </summary>
	  [FieldOffset(0)]
	  private readonly byte m_trackNr;


	  /// <summary>
	  /// Stores a disc number in memory.
	  /// </summary>
	  [FieldOffset(1)]
	  private readonly byte m_discNr;


	  /// <summary>
	  /// Stores a dead/undead status in memory; contains a non-zero value
	  /// when the object is a dead track.
	  /// </summary>
	  [FieldOffset(2)]
	  private readonly short m_dead;


      //------------------------------
      /// <summary>
      /// <c>"dead"</c>.
      /// </summary>
      private const string c_deadString = "dead";
	}
}
