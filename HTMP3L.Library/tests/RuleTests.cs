/*
 * Checks with xUnit assertions how the library behaves: disc and track numbers and their sets,
 * splitting folder names into phrases, diacritic normalization, acronym matching, section trees,
 * reading shortcut files, HTML escaping and option encoding. The private Link and Pack classes
 * supply fixed link data to MemLinkSection, so section grouping is tested without real files. Only
 * the shortcut test touches the disk, through a temporary file that a finally block deletes.
 */
using System;
using System.Collections;
using System.Drawing;
using System.IO;
using Xunit;

namespace HTMP3L
{
	/// <summary>
	/// The rules that the jobs rest on, in the library's own classes.
	/// </summary>
	public class RuleTests
	{
		[Fact]
		public void DiscTrackNumbersParseFormatAndSort() {
			// "312" is expected to parse as disc 3, track 12, so the last two digits form the
			// track and a leading digit the disc.
			DiscTrackNumber n = new DiscTrackNumber("312");
			Assert.Equal(new[] {3, 12}, new[] {n.DiscNumber, n.TrackNumber});
			Assert.Equal(new[] {"05", "312", "dead", ""}, new[] {new DiscTrackNumber("5").ToString(), n.ToString(),
				new DiscTrackNumber("dead").ToString(), new DiscTrackNumber(null).ToString()});
			// Zero, a three-digit value with a leading zero, non-digits, four digits and a
			// capitalized "Dead" are each expected to be refused.
			foreach (string bad in new[] {"0", "012", "9x", "1000", "Dead"})
				Assert.Throws<ArgumentException>(() => new DiscTrackNumber(bad));
			Assert.Throws<ArgumentOutOfRangeException>(() => new DiscTrackNumber(1, 0));
			// The expected ascending order is Dead, then Empty, then a track without a disc, then
			// a disc-qualified track.
			DiscTrackNumber[] sorted = {DiscTrackNumber.Dead, DiscTrackNumber.Empty, new DiscTrackNumber(99), new DiscTrackNumber(1, 2)};
			for (int i = 1; i < sorted.Length; i++)
				Assert.True(sorted[i - 1].CompareTo(sorted[i]) < 0);
		}

		[Fact]
		public void DiscTrackNumberSetsTakeEachDefinedNumberOnce() {
			DiscTrackNumberSet plain = new DiscTrackNumberSet(), discs = new DiscTrackNumberSet();
			Assert.True(plain.Add(new DiscTrackNumber(7)) && plain.Add(new DiscTrackNumber(3)));
			// A repeated number, Dead and Empty are expected to be refused.
			Assert.False(plain.Add(new DiscTrackNumber(7)) || plain.Add(DiscTrackNumber.Dead) || plain.Add(DiscTrackNumber.Empty));
			// Disc 1 track 7 is expected to count as distinct from a plain track 7.
			Assert.True(plain.Add(new DiscTrackNumber(1, 7)) && plain.Add(new DiscTrackNumber(2, 3)));
			Assert.True(discs.Add(new DiscTrackNumber(1, 5)) && discs.Add(new DiscTrackNumber(2, 3)) && discs.Add(new DiscTrackNumber(9, 99)));
			Assert.False(discs.Add(new DiscTrackNumber(2, 3)));
			// The plain set holds 7, 3, 1-7 and 2-3, giving a count of 4, and 7 is the last track
			// on disc 0.
			Assert.Equal(new[] {4, 7, 3}, new[] {plain.Count, plain.GetLastTrackNumber(0), discs.Count});
			// A disc with no entries, such as disc 3, is expected to report 0.
			Assert.Equal(new[] {5, 3, 0, 99}, new[] {discs.GetLastTrackNumber(1), discs.GetLastTrackNumber(2),
				discs.GetLastTrackNumber(3), discs.GetLastTrackNumber(9)});
		}

		[Fact]
		public void FolderNamesSplitIntoPhrasesThatMatchTitles() {
			PhrasePurgerList list = new PhrasePurgerList();
			list.Append("Abba");
			// The outer spaces and the " - " and " / " separators are expected to split this text
			// into three phrases, for a total of 4 with "Abba".
			list.Append(" Red_Hot_Chili_Peppers - Motörhead / Straße ");
			Assert.Equal(4, list.Count);
			// The full-words call is expected to match the 21 characters of "RED HOT CHILI
			// PEPPERS", with underscores read as spaces and case ignored; the third call matches
			// the 4-letter acronym from index 2.
			Assert.Equal(new[] {21, -1, 4}, new[] {list[1].GetCall(0)("RED HOT CHILI PEPPERS - x", 0),
				list[1].GetCall(1)("RHCP x", 0), list[1].GetCall(2)("x RHCP - y", 2)});
			// ö is expected to match both "o" and "oe", so the matched lengths are 9 and 10.
			Assert.Equal(new[] {9, 10}, new[] {list[2].GetCall(0)("Motorhead", 0), list[2].GetCall(0)("Motoerhead", 0)});
			Assert.Equal(new[] {7, 6}, new[] {list[3].GetCall(0)("STRASSE", 0), list[3].GetCall(0)("Straße", 0)});
			// Unappend is expected to drop every phrase from the last Append, not just one.
			list.Unappend();
			Assert.Equal(1, list.Count);
		}

		[Fact]
		public void DiacriticsNormalizeNaturallyAndTheGermanWay() {
			string natural, ungermanized;
			// The result is true because the German form differs from the natural one: ö becomes o
			// or oe, ß stays or becomes ss, and Æ becomes Ae in both.
			Assert.True(Diacritics.Normalize("Motörhead Straße Æon", out natural, out ungermanized));
			Assert.Equal(new[] {"Motorhead Straße Aeon", "Motoerhead Strasse Aeon"}, new[] {natural, ungermanized});
			// Without German-specific letters the result is false and both outputs are the same
			// instance.
			Assert.False(Diacritics.Normalize("Café", out natural, out ungermanized));
			Assert.Same(natural, ungermanized);
			Assert.Equal("Cafe", natural);
			// The result is the length of the match in the second string, and the flag selects the
			// German form; a longer pattern, or a mismatch from index 2, gives -1.
			Assert.Equal(new[] {9, 9, -1, -1}, new[] {Diacritics.MatchNormalized("MOTORHEAD", "Motörhead - x", 0, false),
				Diacritics.MatchNormalized("Motoerhead", "Motörhead", 0, true),
				Diacritics.MatchNormalized("Motorheads", "Motörhead", 0, false),
				Diacritics.MatchNormalized("Abba", "x Abbx", 2, false)});
		}

		[Fact]
		public void AcronymsStandForTheInitialsOfWords() {
			Acronym simple = Acronym.Create("RHCP", false), extended = Acronym.Create("Red Hot  Chili Peppers", true);
			// Traced through Matches: the end of the string ends the first match at 22, and the
			// space after "Peppers" ends the second at 21; in the third, "-" is neither the
			// initial P nor whitespace, and "rhcp" fails because initials compare
			// case-sensitively.
			Assert.Equal(new[] {22, 21, -1, -1}, new[] {simple.Matches("Red  Hot Chili Peppers", true, 0),
				simple.Matches("Red Hot Chili Peppers - x", true, 0), simple.Matches("Red Hot Chili - x", true, 0),
				simple.Matches("rhcp", true, 0)});
			// Simple matching needs whitespace or the end of the string after the initials: index
			// 6 is a space, so the result is 4, while "X" at index 4 gives -1.
			Assert.Equal(new[] {4, 4, -1}, new[] {extended.Matches("x RHCP - y", false, 2), extended.Matches("RHCP", false, 0),
				extended.Matches("RHCPX", false, 0)});
			// Each case is expected to give null: too short, too long, a digit, only two initials,
			// and an "&" that begins a word.
			Assert.Equal(new Acronym[5], new[] {Acronym.Create("AB", false), Acronym.Create("ABCDE", false), Acronym.Create("A1C", false),
				Acronym.Create("One Two", true), Acronym.Create("Rock & Roll Hall", true)});
			// The fifth initial arrives when count already equals the maximum of 4, so Create
			// returns null.
			Assert.Null(Acronym.Create("Aa Bb Cc Dd Ee", true));
		}

		private sealed class Link : ILinkInfo {
			private readonly DiscTrackNumber m_number;
			private readonly string m_title;

			public Link(string number, string title) {
				m_number = new DiscTrackNumber(number);
				m_title = title;
			}

			public string Href { get { return m_title + ".MP3"; } }
			public DiscTrackNumber Number { get { return m_number; } }
			public string Title { get { return m_title; } }
		}

		private sealed class Pack : ILinkInfoPack {
			private readonly Link[] m_links;

			public Pack(params Link[] links) {
				m_links = links;
			}

			public int LooseCount { get { return 0; } }

			/// <summary>
			/// Scans every link and keeps the largest track on the given disc, or 0 when none is on
			/// it.
			/// </summary>
			public int GetLastTrackNr(int discNr) {
				int last = 0;
				foreach (Link link in m_links)
					if (link.Number.DiscNumber == discNr)
						last = Math.Max(last, link.Number.TrackNumber);
				return last;
			}

			public IEnumerator GetEnumerator() {
				return m_links.GetEnumerator();
			}
		}

		/// <summary>
		/// The cast to MemLink means the enumerators under test must yield MemLink items.
		/// </summary>
		private static string[] Titles(IEnumerator links) {
			ArrayList titles = new ArrayList();
			while (links.MoveNext())
				titles.Add(((MemLink)links.Current).Title);
			return (string[])titles.ToArray(typeof(string));
		}

		[Fact]
		public void SectionsHoldNumberedDiscAndLooseLinks() {
			MemLinkSection album = new MemLinkSection("Album", new Pack(new Link("", "b"), new Link("03", "Three"), new Link("", "A")));
			// Numbered links are expected in slots by track number, with null where no link has
			// that number, so track 3 lands in the third slot.
			Assert.Equal(new[] {null, null, "Three"}, Titles(album.EnumerateDisclessNumberedLinks()));
			// Loose links are expected in case-insensitive title order.
			Assert.Equal(new[] {"A", "b"}, Titles(album.EnumerateLooseLinks()));
			Assert.False(album.AnySubDiscs);
			MemLinkSection box = new MemLinkSection("Box", new Pack(new Link("201", "x"), new Link("102", "y"), new Link("02", "z")));
			Assert.True(box.AnySubDiscs);
			Assert.Null(box.EnumerateDisclessNumberedLinks());
			ArrayList discs = new ArrayList();
			foreach (MemLinkDisc disc in box.GetDiscs())
				discs.Add(disc.Number + ":" + string.Join(",", Titles(disc.GetEnumerator())));
			// Each disc lists its track slots, and an empty title marks an unused number, so disc
			// 0's track 2 follows an empty slot 1.
			Assert.Equal(new[] {"0:,z", "1:,y", "2:x"}, discs.ToArray());
		}

		[Fact]
		public void SectionTreesCompactAndGiveInitialsInPathOrder() {
			Link link = new Link("", "t");
			MemLinkSection root = new MemLinkSection("", new Pack()), wrap = new MemLinkSection("Wrap", new Pack());
			// Wrap has no links and a single child, so its compact form is expected to be that
			// child.
			wrap.Lead(new MemLinkSection("Wrap/Only", new Pack(link)));
			Assert.Equal("Wrap/Only", wrap.CompactEquivalent.Path);
			// A section with no links and no children is expected to compact to null.
			Assert.Null(new MemLinkSection("Empty", new Pack()).CompactEquivalent);
			root.Lead(new MemLinkSection("beatles", new Pack(new Link("101", "d"))));
			root.Lead(wrap.CompactEquivalent);
			root.Lead(new MemLinkSection("Abba", new Pack(link)));
			root.Lead(new MemLinkSection("Bach", new Pack(link)));
			Assert.Same(root, root.CompactEquivalent);
			Assert.True(root.AnySubDiscs);
			// Initials are expected upper-cased, sorted and without repeats, so "Bach" and
			// "beatles" share B.
			Assert.Equal(new[] {"A", "B", "W"}, root.GetInitials());
			ArrayList paths = new ArrayList();
			foreach (MemLinkSection section in root)
				paths.Add(section.Path);
			// Child sections are expected to enumerate in case-insensitive path order.
			Assert.Equal(new[] {"Abba", "Bach", "beatles", "Wrap/Only"}, paths.ToArray());
			Assert.Equal(4, root.Count);

			AnchorNameProvider names = new AnchorNameProvider();
			Assert.Equal(new[] {"A", "a2", "a3", "D"}, new[] {names.GetAnchorName("A"), names.GetAnchorName("Ü"),
				names.GetAnchorName("b"), names.GetAnchorName("D")});
		}

		[Fact]
		public void ShortcutFilesGiveTheUrlOfTheirInternetShortcutSection() {
			string file = Path.GetTempFileName();
			try {
				Func<string, string> href = text => {
					File.WriteAllText(file, text);
					return InputScheme.IEShortcutScheme.GetHref(new FileInfo(file));
				};
				// Only URL in the [InternetShortcut] section counts, the header matches despite
				// case and spaces, and the surrounding quotes are stripped.
				Assert.Equal("http://a/", href("[Other]\r\nURL=http://wrong/\r\n [ internetshortcut ]\r\nIconFile=x\r\n  url = \"http://a/\" \r\n"));
				// A lone trailing quote is expected to stay in the URL.
				Assert.Equal("http://b/\"", href("[InternetShortcut]\nURL=http://b/\"\n"));
				// Null is expected for a URL in another section, for an empty first URL, and for a
				// file with no section.
				Assert.Equal(new string[3], new[] {href("[InternetShortcut]\r\n[Other]\r\nURL=http://c/\r\n"),
					href("[InternetShortcut]\r\nURL=\r\nURL=http://d/\r\n"), href("URL=http://e/\r\n")});
			} finally {
				File.Delete(file);
			}
			Assert.Same(InputScheme.IEShortcutScheme, InputScheme.FromIndex(InputScheme.IEShortcutScheme.Index));
			// Index 7 is expected to give MP3Scheme.
			Assert.Same(InputScheme.MP3Scheme, InputScheme.FromIndex(7));
			// Zero reads "No", counts are singular or plural, a single section adds no section
			// clause, and 1000 has no thousands separator.
			Assert.Equal(new[] {"No MP3 files listed", "1 Internet link listed", "2 MP3 files listed in 1 section",
				"1000 Internet links listed in 3 sections"}, new[] {InputScheme.MP3Scheme.GetCountReport(0, 0),
				InputScheme.IEShortcutScheme.GetCountReport(1, 1), InputScheme.MP3Scheme.GetCountReport(2, 1),
				InputScheme.IEShortcutScheme.GetCountReport(1000, 3)});
		}

		[Fact]
		public void HtmlEscapesQuotesAmpersandsAndBrackets() {
			// Quotes become a numeric entity, while non-ASCII letters and apostrophes pass through
			// unchanged.
			Assert.Equal("&#34;Rock&amp;Roll&#34; &lt;b&gt; ü'", StrWork.HTMLize("\"Rock&Roll\" <b> ü'"));
		}

		[Fact]
		public void OptionValuesEncodeAndDecode() {
			// The alpha byte is expected to be ignored, and the text is uppercase hex in RRGGBB
			// order.
			Assert.Equal(new[] {"FF8000", "default", "none"}, new[] {HTMLColor.FromDrawingColor(Color.FromArgb(0, 255, 128, 0)).ToString(),
				HTMLColor.Default.ToString(), HTMLLinkTextDeco.FromInt32(2).ToString()});
			Assert.Equal(Color.FromArgb(255, 255, 128, 0), HTMLColor.FromInt32(unchecked((int)0xFFFF8000)).ToDrawingColor());
			Assert.Throws<ArgumentException>(() => HTMLColor.FromInt32(1));
			Assert.Throws<ArgumentException>(() => HTMLLinkTextDeco.FromInt32(3));
			HTMLOption color = HTMLOption.FromName("textcolor");
			Assert.Equal(HTMLColor.FromInt32(-1), color.Decode(-1));
			// Decode is expected to return null for 5 and for the string, but to throw for a
			// double.
			Assert.Null(color.Decode(5));
			Assert.Null(color.Decode("FFFFFF"));
			Assert.Throws<ArgumentException>(() => color.Decode(1.5));
			Assert.Equal(HTMLLinkTextDeco.Underline, HTMLOption.FromID(HTMLOptionID.LinkTextDeco).Decode(1));
			HTMLOptionSet set = new HTMLOptionSet();
			// The indexer is expected to refuse a value of another option's type, while null
			// resets the option to its default.
			Assert.Throws<ArgumentException>(() => set[HTMLOptionID.TextColor] = HTMLLinkTextDeco.None);
			set[HTMLOptionID.TextColor] = HTMLColor.FromInt32(-1);
			set[HTMLOptionID.TextColor] = null;
			Assert.Equal(HTMLColor.Default, set.TextColor);
		}
	}
}
