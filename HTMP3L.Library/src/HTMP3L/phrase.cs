/*
 * Splits a directory name into phrases and wraps each one in a purger whose three matching calls
 * build their matchers only on first use. The list adds and removes one directory's phrases at a
 * time, in stack order.
 */
using System;
using System.Text.RegularExpressions;

namespace HTMP3L
{

public class PhrasePurger
{
	private bool m_gotDiacritics = false;
	private bool m_gotAsAcronym = false;
	private bool m_gotWithAcronym = false;
	private readonly string m_normal;
	private string m_natural;
	private string m_ungermanized;
	private Acronym m_asAcronym;
	private Acronym m_withAcronym;

	public delegate int PurgingCall(string s, int start);

	public PhrasePurger(string phrase) {
		m_normal = phrase;
	}

	/// <summary>
	/// Must equal the count of indexes GetCall handles (0..2); Struckness reserves this many
	/// cut-point slots per phrase.
	/// </summary>
	public static int CallCount {
		get { return 3; }
	}

	public PurgingCall GetCall(int index) {
		switch (index) {
		case 0: return new PurgingCall(this.PurgeDiacritics);
		case 1: return new PurgingCall(this.PurgeAsAcronym);
		case 2: return new PurgingCall(this.PurgeWithAcronym);
		}
		return null;
	}

	private int PurgeAsAcronym(string s, int start) {
		// A separate flag marks the build as done, since Acronym.Create may return null, and a
		// null acronym is then answered with -1.
		if (!m_gotAsAcronym) {
			m_asAcronym = Acronym.Create(m_normal, false);
			m_gotAsAcronym = true;
		}
		return (m_asAcronym == null ? -1 : m_asAcronym.Matches(s, true, start));
	}

	private int PurgeDiacritics(string s, int start) {
		if (!m_gotDiacritics) {
			Diacritics.Normalize(m_normal, out m_natural, out m_ungermanized);
			m_gotDiacritics = true;
		}
		int result = Diacritics.MatchNormalized(m_natural, s, start, false);
		// Falls back to the ungermanized form only when the natural form gives a negative result.
		if (result < 0) {
			result = Diacritics.MatchNormalized(m_ungermanized, s, start, true);
		}
		return result;
	}

	private int PurgeWithAcronym(string s, int start) {
		if (!m_gotWithAcronym) {
			m_withAcronym = Acronym.Create(m_normal, true);
			m_gotWithAcronym = true;
		}
		return (m_withAcronym == null ? -1 : m_withAcronym.Matches(s, false, start));
	}
}

public class PhrasePurgerList
{
	#region Fields (3) 

	/// <summary>
	/// Matches the start, ' - ', '/' with its surrounding spaces, and the end; e.g. Foo_Bar - Baz
	/// splits into Foo Bar and Baz, plus empty pieces that Append drops.
	/// </summary>
	private static readonly Regex c_dirNameSplitter = StrWork.CreateCompiledRegex(
		@"\A *" + // immaterial spaces in the beginning
		@"| +- +" + // whitespaced ' - 'becomes string separation mark
		@"| */ *" + // any ' / ' becomes string separation mark
		@"| *\z" // any space at end
	);
	private readonly System.Collections.Stack m_counts = new System.Collections.Stack();
	private readonly System.Collections.ArrayList m_purgers = new System.Collections.ArrayList();

	#endregion Fields 

	#region Properties (2) 

	public int Count {
		get { return m_purgers.Count; }
	}

	public PhrasePurger this[int index] {
		get { return (PhrasePurger)m_purgers[index]; }
	}

	#endregion Properties 

	#region Methods (2) 

	// Public Methods (2) 

	public void Append(string dirName) {
		// Stores the count from before this directory so that Unappend removes exactly its
		// phrases; Append and Unappend calls must nest like a stack.
		m_counts.Push(Count);
		foreach (string s in c_dirNameSplitter.Split(StrWork.Deunderscore(dirName))) {
			if (s.Length > 0) {
				m_purgers.Add(new PhrasePurger(s));
			}
		}
	}

	public void Unappend() {
		int i = (int)m_counts.Pop();
		m_purgers.RemoveRange(i, Count - i);
	}
	#endregion Methods 

}
}
