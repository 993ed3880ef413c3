using System;
using System.Globalization;
using System.Runtime.InteropServices;

using System.Drawing;
using Microsoft.Win32;
using System.Security.Permissions;
using System.Windows.Forms;



namespace HTMP3L {
	/// <summary>
	/// Represents an HTML color value.
	/// </summary>
	[StructLayout(LayoutKind.Explicit, Size = 4)]
	public struct HTMLColor : IInt32EncodableHTMLOptionValue {
	  //------------------------------
	  /// <summary>
	  /// Gets the default color.
	  /// </summary>
	  public static readonly HTMLColor Default = new HTMLColor();


	  //------------------------------
	  /// <summary>
	  /// Gets a value indicating whether this color is the default color.
	  /// </summary>
	  public bool IsDefault {
		get {
		  return (m_whole == 0);
		}
	  }


	  //------------------------------
	  /// <summary>
	  /// Returns an instance equal to the specified drawing color.
	  /// </summary>
	  public static HTMLColor FromDrawingColor(Color value) {
		// The alpha byte is forced to 0xFF, so every non-default color is negative and never
		// equals the default value of 0.
		return new HTMLColor(value.ToArgb() | c_minWhole);
	  }


	  /// <summary>
	  /// Returns an instance equal to the specified integral number, in the same
	  /// encoding as returned by <c>ToInt32</c>.
	  /// </summary>
	  public static HTMLColor FromInt32(int value) {
		// Valid encodings are 0, the default, or values from 0xFF000000 to 0xFFFFFFFF, i.e.
		// negative ints. This matches the values that FromDrawingColor produces.
		if (value > 0 || value < c_minWhole)
		  throw new ArgumentException(null, "value");

		return new HTMLColor(value);
	  }


	  //------------------------------
	  /// <summary>
	  /// Returns a system drawing color that is equal to this instance.
	  /// </summary>
	  /// <exception cref="InvalidOperationException"><c>IsDefault</c> is true.</exception>
	  public Color ToDrawingColor() {
		int whole = m_whole;

		if (whole == 0)
		  throw new InvalidOperationException();

		return Color.FromArgb(whole);
	  }


	  /// <summary>
	  /// Returns an integral number (negative unless this is the default color)
	  /// that is equal to this instance.
	  /// </summary>
	  public int ToInt32() {
		return m_whole;
	  }


	  //------------------------------
	  /// <summary>
	  /// Returns the string representation of this instance.
	  /// </summary>
	  public override string ToString() {
		int whole = m_whole;

		if (whole == 0)
		  return c_defaultString;

		// Alpha is dropped and the six hex digits are RGB. For example, red gives "FF0000".
		return (whole & c_rgbMask).ToString("X6",
		  NumberFormatInfo.InvariantInfo);
	  }


	  //------------------------------
	  /// <summary>
	  /// Initializes a new instance with the specified ARBG HTML value.
	  /// </summary>
	  /// <param name="value">If set to zero then the default color is used.</param>
	  private HTMLColor(int value) {
		// The byte fields overlap m_whole, so they are cleared first and then overwritten by the
		// whole value. Assigning all fields satisfies the struct constructor rules.
		m_red = m_green = m_blue = 0;
		m_whole = value;
	  }


	  //------------------------------
	  /// <summary>
	  /// Stores the whole structure as an integral number in memory.
	  /// </summary>
	  [FieldOffset(0)]
	  private readonly int m_whole;


	  /// <summary>
	  /// Stores the blue color component in memory.
	  /// </summary>
	  [FieldOffset(0)]
	  private readonly byte m_blue;


	  /// <summary>
	  /// Stores the green color component in memory.
	  /// </summary>
	  [FieldOffset(1)]
	  private readonly byte m_green;


	  /// <summary>
	  /// Stores the red color component in memory.
	  /// </summary>
	  [FieldOffset(2)]
	  private readonly byte m_red;


      //------------------------------
	  /// <summary>
	  /// <c>"default"</c>.
	  /// </summary>
	  private const string c_defaultString = "default";


	  /// <summary>
	  /// Indicates the possible redundancy bits of this structure
	  /// unless the color is the default color.
	  /// </summary>
	  private const int c_minWhole = unchecked((int) 0xff000000);


	  /// <summary>
	  /// Mask for the red, green and blue bits.
	  /// </summary>
	  private const int c_rgbMask = 0x00ffffff;
	}



	//------------------------------
	/// <summary>
	/// Represents the scheme for an HTML link's text decoration.
	/// </summary>
    public struct HTMLLinkTextDeco : IInt32EncodableHTMLOptionValue {
	  /// <summary>
      /// A default text decoration.
      /// </summary>
      public static readonly HTMLLinkTextDeco Default = new HTMLLinkTextDeco(Deco.Default);


      /// <summary>
      /// An underlined text decoration.
      /// </summary>
      public static readonly HTMLLinkTextDeco Underline = new HTMLLinkTextDeco(Deco.Underline);


      /// <summary>
      /// No text decoration.
      /// </summary>
      public static readonly HTMLLinkTextDeco None = new HTMLLinkTextDeco(Deco.None);


	  //------------------------------
	  /// <summary>
	  /// Gets a value indicating whether this instance is the default value.
	  /// </summary>
	  public bool IsDefault {
		get {
		  return (m_deco == Deco.Default);
		}
	  }


	  //------------------------------
      /// <summary>
      /// Gets an instance equal to the specified integral number,
      /// in the same encoding as returned by <c>ToInt32</c>.
      /// </summary>
	  public static HTMLLinkTextDeco FromInt32(int value) {
	    // 0, 1 and 2 correspond to Default, Underline and None. These also index c_strings, so the
	    // enum values and the array order must stay in step.
	    if (value < 0 || value > 2)
          throw new ArgumentException(null, "value");

		return new HTMLLinkTextDeco((Deco) value);
	  }



	  //------------------------------
	  /// <summary>
	  /// Returns an integral number that is equal to
	  /// this instance.
	  /// </summary>
	  public int ToInt32() {
		return (int) m_deco;
	  }


      //------------------------------
	  /// <summary>
	  /// Returns the string representation of this instance.
	  /// </summary>
	  public override string ToString() {
        return c_strings[(int) m_deco];
	  }


	  //------------------------------
      /// <summary>
      /// Initializes a new instance with the specified text deco.
      /// </summary>
      private HTMLLinkTextDeco(Deco deco) {
        m_deco = deco;
      }


	  //------------------------------
      /// <summary>
      /// Specifies the CSS values.
      /// </summary>
      private enum Deco {
        /// <summary>
        /// The default text decoration.
        /// </summary>
		  Default = 0,


		  /// <summary>
		  /// An underline text decoration.
		  /// </summary>
		  Underline = 1,


		  /// <summary>
		  /// No text decoration.
		  /// </summary>
		  None = 2
      };


	  //------------------------------
      /// <summary>
      /// Holds the text deco.
      /// </summary>
      private readonly Deco m_deco;


	  /// <summary>
	  /// Maps the <c>Deco</c> values to strings.
	  /// </summary>
	  private static readonly string[] c_strings = {
          "default", "underline", "none"
      };
    }
}
