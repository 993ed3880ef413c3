/*
 * Contracts for a link's target, title and number, and for an enumerable pack of such links.
 */
namespace HTMP3L
{
	public interface ILinkInfoPack : System.Collections.IEnumerable
	{
		int LooseCount { get; } // the nr. of loose links
		int GetLastTrackNr ( int discNr );
	}

	public interface ILinkInfo
	{
		string Href { get; }
		DiscTrackNumber Number { get; }
		string Title { get; }
	}
}
