using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;

namespace HTMP3L
{
	/// <summary>
	/// Defines a scheme of work of the HTMP3L.
	/// </summary>
	public sealed class InputScheme
	{
		public readonly int Index;
		public readonly string SearchPattern;
		public readonly bool PurgingNumbers;
		public readonly bool UsingHalfHrefs;
		private readonly HrefMaker m_hrefMaker;
		private readonly string m_pluralItemName;
		private readonly string m_singularItemName;
		private readonly string m_title;

		/// <summary>
		/// Matches the section header line that starts the shortcut data.
		/// </summary>
		private static readonly Regex c_shortcutSectionRegex =
			StrWork.CreateCompiledRegex(
				@"(?i)^\s*\[\s*InternetShortcut\s*\]");

		/// <summary>
		/// Any later line starting with a bracket begins another section and ends the search.
		/// </summary>
		private static readonly Regex c_sectionRegex =
			StrWork.CreateCompiledRegex(@"^\s*\[");

		/// <summary>
		/// The URL value may be wrapped in double quotes; the back-reference requires a closing
		/// quote only when an opening one was present.
		/// </summary>
		private static readonly Regex c_urlLineRegex =
			StrWork.CreateCompiledRegex(
				@"(?i)^\s*URL\s*=\s*(?<quot>""?)(?<url>.*?)\k<quot>\s*$");

		/// <summary>
		/// Provides <see href='InputScheme'/> equivalent of specified index.
		/// </summary>
		/// <param name="index">
		/// An index of <see href='InputScheme'/> to find.
		/// </param>
		/// <returns>
		/// Found object.
		/// </returns>
		public static InputScheme FromIndex(int index)
		{
			switch(index)
			{
				// Any unknown index falls back to the MP3 scheme.
				case 1:
					return IEShortcutScheme;
			}
			return MP3Scheme;
		}

		/// <summary>
		/// Represents a scheme that defines how to process Internet shortcut files.
		/// </summary>
		public static readonly InputScheme IEShortcutScheme = new InputScheme(
			1,
			"*.URL",
			"Internet links of %R",
			"Internet link",
			"Internet links",
			new HrefMaker(ReadURL),
			false,
			false);

		/// <summary>
		/// Represents a scheme that defines how to process MP3 audio files.
		/// </summary>
		public static readonly InputScheme MP3Scheme = new InputScheme(
			0,
			"*.MP3",
			"MP3 gallery of %R",
			"MP3 file",
			"MP3 files",
			new HrefMaker(GetFileName),
			true,
			true);

		private static string GetFileName(FileInfo file)
		{
			return file.Name;
		}

		/// <summary>
		/// Gets 'how many' type of text that suitable for being moniitored below the command buttons.
		/// </summary>
		/// <param name="itemsCount">
		/// The amount of files to process in certain directory specified by user.
		/// </param>
		/// <param name="sectionsCount">
		/// The count of output sections.
		/// </param>
		public string GetCountReport(int itemsCount, int sectionsCount)
		{
			switch(itemsCount)
			{
				case 0:
					return "No " + m_pluralItemName + " listed";
				case 1:
					return "1 " + m_singularItemName + " listed";
				default:
					NumberFormatInfo nfi = NumberFormatInfo.InvariantInfo;
					return itemsCount.ToString(nfi) + ' ' + m_pluralItemName +
						" listed in " + sectionsCount.ToString(nfi) + (
						(sectionsCount == 1) ? " section" : " sections");
			}
		}

		public string GetHref(FileInfo file)
		{
			return m_hrefMaker(file);
		}

		public string GetTitle(string rootDir)
		{
			// %R in the title template is replaced by the root folder, e.g. "MP3 gallery of
			// C:\Music".
			return m_title.Replace("%R", rootDir);
		}

		private InputScheme(int index, string searchPattern, string title,
							string singularItemName, string pluralItemName,
							HrefMaker hrefMaker, bool usingHalfHrefs, bool purgingNumbers)
		{
			Index = index;
			SearchPattern = searchPattern;
			m_title = title;
			m_singularItemName = singularItemName;
			m_pluralItemName = pluralItemName;
			m_hrefMaker = hrefMaker;
			UsingHalfHrefs = usingHalfHrefs;
			PurgingNumbers = purgingNumbers;
		}

		private delegate string HrefMaker(FileInfo file);

		private static string ReadURL(FileInfo file)
		{
			StreamReader sr;
			try
			{
				sr = file.OpenText();
			}
			catch(SystemException)
			{
				return null; // skip inaccesible or null size files
			}
			string html;
			try
			{
				html = SubReadURL(sr);
			}
			catch(IOException)
			{
				// According to fact that file size is over zero but we got nothing
				html = null;
			}
			finally
			{
				sr.Close();
			}
			return html;
		}

		/// <summary>
		/// Gets the first 'URL=' line that follows to 'InternetShortcut' line.
		/// </summary>
		private static string SubReadURL(StreamReader sr)
		{
			string href = null;
			for(bool foundTagLine = false; ;)
			{
				string line = sr.ReadLine();
				if(line == null)
					break;
				if(foundTagLine)
				{
					if(c_sectionRegex.IsMatch(line))
						break;
					Match urlMatch = c_urlLineRegex.Match(line);
					if(urlMatch.Success)
					{
						string url = urlMatch.Groups["url"].Value;
						if(url.Length > 0)
						{
							href = url;
							break;
						}
						// A URL line with an empty value also ends the search, leaving the result
						// null.
						break;
					}
				}
				else if(c_shortcutSectionRegex.IsMatch(line))
				{
					foundTagLine = true;
				}
			}
			return href;
		}
	}

	/// <summary>
	/// Represents a chain of links that reside in a common directory.
	/// </summary>
	public sealed class MemLinkSection : IEnumerable
	{
		[Flags]
		private enum Flags
		{
			IsFollower		= 1,
			Unsorted		= 2,
			AnySubDiscs		= 4,
		}

		private object m_followers;
		private readonly MemLink[] m_looseLinks;
		private readonly object m_numberedLinks;
		private readonly string m_path;
		private Flags m_flags;

		public MemLinkSection(string path, ILinkInfoPack links)
		{
			m_path = path;

			// How many loose links and how many linked will be listed depends upon
			// cultural impact that is difficult to categorize. Therefore we have no
			// exact initial size for the ArrayLists..
			ArrayList looseLinks = null;
			// Disc numbers index this array directly, so they must lie between 0 and 9.
			MemLink[][] numberedLinks = new MemLink[DiscTrackNumber.MaxDiscNumber + 1][];
			SortedList extraDiscs = null;
			MemLink memLink;

			foreach(ILinkInfo link in links)
			{
				memLink.Href = link.Href;
				memLink.Title = link.Title;

				DiscTrackNumber number = link.Number;
				if(number.IsDefined == false)
				{
					if(looseLinks == null)
						looseLinks = new ArrayList(links.LooseCount);
					looseLinks.Add(memLink);
					continue;
				}

				int disc = number.DiscNumber;
				int track = number.TrackNumber;
				MemLink[] discArray = numberedLinks[disc];
				if(discArray == null)
				{
					// Each disc's array is sized by its highest track number; tracks are 1-based,
					// so track 1 goes to slot 0 and unused slots stay empty.
					numberedLinks[disc] = discArray =
						new MemLink[links.GetLastTrackNr(disc)];

					// We avoid creating a substantially disk
					// for the 'AnySubDiscs' = false cases
					if(disc != 0)
					{
						MemLinkDisc oneDisc = new MemLinkDisc(disc, discArray);
						if(extraDiscs == null)
							extraDiscs = new SortedList();
						// A second link on the same disc finds the array already made, so each
						// disc number is added only once.
						extraDiscs.Add(disc, oneDisc);
					}
				}
				discArray[track - 1] = memLink;
			}

			if(extraDiscs == null)
			{
				// Without extra discs the numbered links are a plain array, otherwise an array of
				// discs sorted by number; readers tell the forms apart by type.
				m_numberedLinks = numberedLinks[0];
			}
			else
			{
				// When extra discs exist, disc-0 tracks become a disc of their own, sorted first.
				if(numberedLinks[0] != null)
					extraDiscs.Add(0, new MemLinkDisc(0, numberedLinks[0]));
				MemLinkDisc[] aDiscs = new MemLinkDisc[extraDiscs.Count];
				extraDiscs.Values.CopyTo(aDiscs, 0);
				m_numberedLinks = aDiscs;
				m_flags = Flags.AnySubDiscs;
			}

			if(looseLinks != null)
			{
				// Loose links sort by title, then by href, ignoring case.
				looseLinks.Sort();
				m_looseLinks = (MemLink[])looseLinks.ToArray(typeof(MemLink));
			}
		}

		public bool AnySubDiscs
		{
			get {return ((m_flags & Flags.AnySubDiscs) != 0);}
		}

		public MemLinkSection CompactEquivalent
		{
			get
			{
				// Returns this section if it holds links, the single non-empty descendant if
				// exactly one exists, otherwise this, or null when none has links.
				if(IsEmpty == false)
					return this;
				MemLinkSection result = null;
				IEnumerator enumerator = GetFollowersEnumerator(false);
				while(enumerator.MoveNext())
				{
					MemLinkSection subEqu = ((MemLinkSection)enumerator.Current).CompactEquivalent;
					if(subEqu != null)
					{
						if(result != null)
							return this; // has >=2 non-empty followers
						result = subEqu;
					}
				}
				return result; // can be null (if all the followers are void)
			}
		}

		/// <summary>
		/// Gets the count of non-empty sections, this one and its folowers included.
		/// </summary>
		public int Count
		{
			get
			{
				int result = IsEmpty ? 0 : 1;
				IEnumerator enumerator = GetFollowersEnumerator(false);
				while(enumerator.MoveNext())
					result += ((MemLinkSection)enumerator.Current).Count;
				return result;
			}
		}

		public bool IsEmpty
		{
			get
			{
				return ((m_looseLinks == null) && (m_numberedLinks == null));
			}
		}

		public string Path
		{
			get {return m_path;}
		}

		public IEnumerator EnumerateDisclessNumberedLinks()
		{
			MemLink[] links = (m_numberedLinks as MemLink[]);
			return (links != null) ? links.GetEnumerator() : null;
		}

		public IEnumerator EnumerateLooseLinks()
		{
			return m_looseLinks?.GetEnumerator();
		}

		public ICollection GetDiscs()
		{
			MemLinkDisc[] discs = (m_numberedLinks as MemLinkDisc[]);
			return (discs != null) ? (ICollection)discs.Clone() : null;
		}

		public IEnumerator GetEnumerator()
		{
			return new MemLinkSectionEnumerator(this);
		}

		/// <summary>
		/// Gets initials of this chain of hrefs, that are considerably upper cased.
		/// </summary>
		/// <returns>
		/// A sorted list of needful items.
		/// </returns>
		public string[] GetInitials()
		{
			ArrayList initials = new ArrayList();
			IEnumerator enumerator = GetFollowersEnumerator(true);
			string initial = null;
			while(enumerator.MoveNext())
			{
				MemLinkSection thisSection = (MemLinkSection)enumerator.Current;
				if(thisSection.GetNewInitial(ref initial))
					initials.Add(initial);
			}

			return (string[])initials.ToArray(typeof(string));
		}

		/// <summary>
		/// Gets the initial of file name at given position.
		/// Uses <see cref='StringInfo.GetNextTextElement(String)'/>.
		/// </summary>
		/// <param name="initial">
		/// Initial of file name at given position.
		/// </param>
		/// <returns>
		/// <b>true</b> if <i>initial</i> has further value, otherwise <b>false</b>.
		/// </returns>
		public bool GetNewInitial(ref string initial)
		{
			string path = m_path;
			if((path == null) || (path.Length == 0))
			{
				initial = null;
				return false;
			}

			// The first text element keeps combining marks and surrogate pairs together as one
			// initial.
			string newInitial = StringInfo.GetNextTextElement(path).ToUpper(CultureInfo.InvariantCulture);
			// Returns true only when the first text element, in upper case, differs from the
			// previous one, so repeats yield no new initial.
			bool result = (string.Equals(initial, newInitial) == false);
			if(result)
				initial = newInitial;
			return result;
		}

		public void Lead(MemLinkSection follower)
		{
			Flags flags = m_flags;
			object followers = m_followers;
			// A single follower is stored directly; an ArrayList is made only when a second one
			// arrives.
			ArrayList al;
			if(followers == null)
			{
				m_followers = follower;
			}
			else
			{
				al = (followers as ArrayList);
				if(al == null)
				{
					(al = new ArrayList()).Add(followers);
					m_followers = al;
				}
				al.Add(follower);
				// Followers are sorted lazily, only when enumerated with sorting requested.
				flags |= Flags.Unsorted;
			}

			Flags followerFlags = follower.m_flags;
			follower.m_flags = followerFlags | Flags.IsFollower;

			// Optimize..
			al = follower.m_followers as ArrayList;
			if(al != null)
				al.TrimToSize();

			// AnySubDiscs spreads upward from the follower so the leader reports it for its whole
			// chain.
			m_flags = (flags | (followerFlags & Flags.AnySubDiscs));
		}

		private int FollowersCount
		{
			get
			{
				object followers = m_followers;
				if(followers != null)
				{
					return ((followers is MemLinkSection) ? 1 :
						((ArrayList)followers).Count);
				}
				return 0;
			}
		}

		private IEnumerator GetFollowersEnumerator(bool sort)
		{
			object followers = m_followers;
			ArrayList al = (followers as ArrayList);
			if(al != null)
			{
				Flags oldFlags = m_flags;
				if((oldFlags & Flags.Unsorted) != 0)
				{
					if(sort)
					{
						al.Sort(MemLinkSectionComparer.Default);
						// Clears the flag so the list is not sorted again until another follower
						// is added.
						m_flags = oldFlags ^ Flags.Unsorted;
					}
				}
				return al.GetEnumerator();
			}

			return new Oneumerator(followers);
		}

		private class MemLinkSectionComparer : IComparer
		{
			public static readonly MemLinkSectionComparer Default = new MemLinkSectionComparer();

			public int Compare(object x, object y)
			{
				return string.Compare(
					((MemLinkSection)x).m_path, ((MemLinkSection)y).m_path,
					true, CultureInfo.InvariantCulture);
			}
		}
		/// <summary>
		/// Walks the section and its followers depth-first in path order, skipping sections with no
		/// links.
		/// </summary>
		private class MemLinkSectionEnumerator : IEnumerator
		{
			private MemLinkSection m_current;
			private Stack m_enumerators;
			private bool m_finished;
			private readonly int m_originalFollowersCount;
			private MemLinkSection m_section;

			public MemLinkSectionEnumerator(MemLinkSection section)
			{
				m_enumerators = new Stack();
				m_originalFollowersCount = section.FollowersCount;
				m_section = section;
			}

			private void Validate()
			{
				MemLinkSection section = m_section;
				if (section != null)
				{
					// Adding a direct follower during enumeration invalidates it for good; changes
					// deeper in the tree are not detected.
					if (m_originalFollowersCount == section.FollowersCount)
						return;
					m_enumerators = null;
					m_section = null;
				}
				throw new InvalidOperationException();
			}

			public object Current
			{
				get
				{
					if(m_current == null)
						throw new InvalidOperationException();
					return m_current;
				}
			}
			
			public bool MoveNext()
			{
				Validate();
				MemLinkSection section = m_current;
				Stack enumerators = m_enumerators;
				bool isCandidate = false;
				if(section == null)
				{
					if(m_finished)
						return false;
					section = m_section;
					isCandidate = true;
				}

				// The root is offered first; after that each step descends into the current
				// section's first follower, or moves to the next sibling up the stack.
				while(isCandidate == false || section.IsEmpty)
				{
					IEnumerator enumerator = section.GetFollowersEnumerator(true);
					while(enumerator.MoveNext() == false)
					{
						if(enumerators.Count == 0)
						{
							m_current = null;
							m_finished = true;
							return false;
						}
						enumerator = (IEnumerator)enumerators.Pop();
					}
					section = (MemLinkSection)enumerator.Current;
					enumerators.Push(enumerator);
					isCandidate = true;
				}

				m_current = section;
				return true;
			}
			
			public void Reset()
			{
				Validate();
				m_current = null;
				m_enumerators.Clear();
				m_finished = false;
			}
		}

		/// <summary>
		/// Enumerates a single follower, or nothing when it is null.
		/// </summary>
		private class Oneumerator : IEnumerator
		{
			private int m_pos;
			private object m_section;

			public Oneumerator(object section)
			{
				m_section = section;
				m_pos = -1;
			}
			
			public object Current
			{
				get
				{
					if (m_pos != 0)
						throw new InvalidOperationException();
					return m_section;
				}
			}
			
			public bool MoveNext()
			{
				bool result = ((m_pos < 0) && (m_section != null));
				m_pos = (result ? 0 : 1);
				return result;
			}
			
			public void Reset()
			{
				m_pos = -1;
			}
		}
	}

	/// <summary>
	/// Represents a link that is neither loose nor associated with a certain section.
	/// </summary>
	public struct MemLink : IComparable
	{
		public string Href;
		public string Title;

		public int CompareTo(object value)
		{
			// Null sorts before every link.
			if (value == null)
				return 1;
			if (!(value is MemLink))
				throw new ArgumentException(null, "value");

			MemLink other = (MemLink)value;
			CultureInfo ci = CultureInfo.InvariantCulture;
			int result = string.Compare(Title, other.Title, true, ci);
			if(result == 0)
				result = string.Compare(Href, other.Href, true, ci);
			return result;
		}
	}

	/// <summary>
	/// Represents collection of links of one numbered disk in one section.
	/// </summary>
	public struct MemLinkDisc : IEnumerable
	{
		public readonly int Number;
		private readonly MemLink[] m_links;

		public MemLinkDisc(int number, MemLink[] links)
		{
			this.Number = number;
			m_links = links;
		}

		public IEnumerator GetEnumerator()
		{
			return m_links.GetEnumerator();
		}
	}
}
