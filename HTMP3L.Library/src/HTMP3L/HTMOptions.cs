/*
 * Declares option identifiers, an option event delegate, and a marker interface for option values,
 * refined by two interfaces that encode a value as Int32 or string.
 */
using System;

namespace HTMP3L
{
	public delegate void HTMLOptionEventHandler ( object sender , HTMLOptionEventArgs e );

	public enum HTMLOptionID { BackgroundColor , TextColor , LinkColor , VisitedLinkColor , HoverLinkColor , ActiveLinkColor , LinkTextDeco }

	/// <summary>
	/// Value of an HTML option.
	/// </summary>
	public interface IHTMLOptionValue {
	}

	public interface IInt32EncodableHTMLOptionValue : IHTMLOptionValue {
		Int32 ToInt32();
	}

	public interface IStringEncodableHTMLOptionValue : IHTMLOptionValue {
		String ToString();
	}

}
