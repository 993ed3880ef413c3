/*
 * Records where each phrase-matching call cut an entry and turns those cut points into one global
 * bit mask; escapes text for HTML; estimates progress through a tree whose size is learned while
 * walking it; and offers three plans that weigh entries through Ponderate, then pick a key through
 * Sign. A non-negative key names a global cut-point slot, while -1 makes
 * Struckness.GetUnstruckData use the number pattern's cut point instead.
 */
namespace HTMP3L
{
using System;
using System.Collections;
using System.Text;
using System.Text.RegularExpressions;

public sealed class Struckness
{
	/// The first number of this pattern that HTM(P3)L found set.
	public DiscTrackNumber Number;
	
	/// The cut point of <see cref="Number"/>.
	public int NumberPatternCutPoint;
	public int NumberPatternID;
	private readonly int[] m_phraseCutPoints;
	private readonly int m_firstPhraseIndex;
	
	public Struckness(int firstPhraseIndex, int lastPhraseIndex) {
		m_firstPhraseIndex = firstPhraseIndex;
		// Holds CallCount slots per phrase for phrases first..last inclusive; e.g. first 2, last 4
		// gives 9 slots, with phrase 3's slots at indexes 3..5.
		m_phraseCutPoints = new int[(lastPhraseIndex - firstPhraseIndex + 1) * c_CutPointsPerPhrase];
	}
	
	/// <summary>
	/// Returns one bit per global slot; a slot is set when its cut point is positive, as every met
	/// half division moves it on, while unmet and never-set slots hold -1 or 0. Slots
	/// before m_firstPhraseIndex stay false, so keys from different entries share one bit space.
	/// </summary>
	public BitArray GetNotations() {
		int offset = m_firstPhraseIndex * c_CutPointsPerPhrase;
		int[] a = m_phraseCutPoints;
		int n = a.Length;
		BitArray bits = new BitArray(offset + n);
		for (int i = 0 ; i < n ; i++) {
			bits[offset++] = a[i] > 0;
		}
		return bits;
	}
	
	public void GetUnstruckData(int key, out int cutPoint,
		out int firstPhraseIndex, ref BitArray notations,
		ref DiscTrackNumber number) {
		if (key >= 0) {
			// A key is a global slot, so the first phrase's offset is subtracted; with first
			// phrase 2 and key 7 the index is 1, and firstPhraseIndex becomes 7/3+1 = 3, the
			// phrase after the one owning the key.
			cutPoint = m_phraseCutPoints[key - m_firstPhraseIndex * c_CutPointsPerPhrase];
			firstPhraseIndex = key / c_CutPointsPerPhrase + 1;
			notations[key] = true;
		} else {
			// A negative key returns the number pattern's cut point, the entry's own first phrase
			// and its Number instead.
			cutPoint = NumberPatternCutPoint;
			firstPhraseIndex = m_firstPhraseIndex;
			number = Number;
		}
	}
	
	public void SetPhraseCutPoints(int index, int[] cutPoints) {
		cutPoints.CopyTo(m_phraseCutPoints,
			(index - m_firstPhraseIndex) * c_CutPointsPerPhrase);
	}
	
	private static readonly int c_CutPointsPerPhrase = PhrasePurger.CallCount;
}

public sealed class StrWork
{
	public static Regex CreateCompiledRegex(string pattern) {
		return new Regex(pattern, RegexOptions.Compiled);
	}

	public static string Deunderscore(string s) {
		return s.Replace('_', ' ');
	}
	
	/// <summary>
	/// Escapes only the four characters below and copies every other character unchanged; e.g.
	/// a&lt;b&amp;c becomes a&amp;lt;b&amp;amp;c.
	/// </summary>
	public static string HTMLize(string s) {
		StringBuilder text = new StringBuilder(s.Length);
		string replacement;
		foreach (char c in s) {
			switch (c) {
			case '"': replacement = "&#34;"; break;
			case '&': replacement = "&amp;"; break;
			case '<': replacement = "&lt;"; break;
			case '>': replacement = "&gt;"; break;
			default: text.Append(c); continue;
			}
			text.Append(replacement);
		}
		return text.ToString();
	}

	private StrWork() {
	}
}

/// Since it's hard to assess the size of a directories and phrase structure, this class supports the calculation of comparable search-progress values.
public sealed class TreeProgressCalculator
{
	/// <summary>
	/// One ProgressItem per tree depth, indexed by degree; the list also serves as the lock for
	/// every member.
	/// </summary>
	private readonly ArrayList m_list = new ArrayList();
	private int m_done;
	
	private class ProgressItem
	{
		public int Found;
		public int Done = 0;
	}

	public double Progress {
		get {
			double progress = 0;
			ArrayList list = m_list;
			lock (list) {
				// Walking from the deepest level up, a level's estimated size is its Found count
				// times one plus the deeper estimate per done item; e.g. level 0 Found 4, Done 2
				// and level 1 Found 6 give (6/2+1)*4 = 16.
				for (int i = list.Count ; i > 0 ; ) {
					ProgressItem item = (ProgressItem)list[--i];
					int done = item.Done;
					if (done != 0) {
						progress /= done;
					}
					progress = (progress + 1) * item.Found;
				}
				if (progress != 0) {
					// Ratio of all completed items to that estimate, capped at 1 because m_done
					// can exceed it; 5 done of 16 gives 0.3125, and an empty list yields 0.
					progress = m_done / progress;
					if (progress > 1) {
						progress = 1;
					}
				}
			}
			return progress;
		}
	}
	
	public void AddDone(int degree) {
		ArrayList list = m_list;
		lock (list) {
			++m_done;
			((ProgressItem)list[degree]).Done++;
		}
	}
	
	public void AddToDo(int degree, int count) {
		ArrayList list = m_list;
		lock (list) {
			ProgressItem item;
			// Depths must be added in order: a degree equal to Count appends a new level, while a
			// larger degree throws from the ArrayList indexer.
			if (degree == list.Count) {
				list.Add(item = new ProgressItem());
			} else {
				item = (ProgressItem)list[degree];
			}
			item.Found += count;
		}
	}
	
	public void Reset() {
		ArrayList list = m_list;
		lock (list) {
			m_done = 0;
			list.Clear();
		}
	}
}

public abstract class UnstruckPlan : IUnstruckPlan
{
	private enum Status { Blank, Valid, Invalid, Signed };

	private Status m_status = Status.Blank;

	protected UnstruckPlan() {
	}

	public bool IsInPlan(IUnstruckable unstruckable) {
		return IsInPlanImpl(unstruckable);
	}

	public PonderateResult Ponderate(IUnstruckable unstruckable) {
		PonderateResult pr = PonderateImpl(unstruckable);
		m_status = (pr == PonderateResult.Abort ? Status.Invalid : Status.Valid);
		return pr;
	}
	abstract protected PonderateResult PonderateImpl(IUnstruckable unstruckable);
	
	public bool Sign(ref int key) {
		bool b = SignImpl(ref key);
		m_status = (b ? Status.Signed : Status.Invalid);
		return b;
	}
	abstract protected bool SignImpl(ref int key);

	protected virtual bool IsInPlanImpl(IUnstruckable unstruckable) {
		return true;
	}
}

public class UnstruckPlan1 : UnstruckPlan
{
	private BitArray m_bits_A; // everything
	private BitArray m_bits_B; // signable only
	private int m_key;

	protected override PonderateResult PonderateImpl(IUnstruckable unstruckable) {
		BitArray bits = unstruckable.GetNotations();
		BitArray bitsB = unstruckable.GetUnstruckableNotations();
		PonderateResult pr;
		if (bitsB != null) {
			// BitArray.Or and And modify the receiver in place and return it, so the union grows in
			// m_bits_B and bitsB keeps this entry's own bits.
			m_bits_B = (m_bits_B == null ? bitsB : m_bits_B.Or(bitsB));
			bits = bits.Or(bitsB);
			pr = PonderateResult.In;
		} else {
			pr = PonderateResult.Out;
		}
		// m_bits_A keeps the intersection of every pondered entry's bits; And and Or throw
		// ArgumentException on differing lengths, so all masks must share one length.
		m_bits_A = (m_bits_A == null ? bits : bits.And(m_bits_A));
		return pr;
	}

	protected override bool SignImpl(ref int key) {
		if (m_bits_B == null) {
			return false;
		}
		// The lowest slot set in both masks wins; e.g. A {1,2} and B {2,3} leave {2}, giving key
		// 2. And also overwrites m_bits_A here.
		BitArray bits = m_bits_A.And(m_bits_B);
		for (int i = 0, n = bits.Length ; i < n ; ++i) {
			if (bits[i]) {
				key = m_key = i;
				return true;
			}
		}
		return false;
	}

	/// <summary>
	/// An entry whose mask already holds the signed slot was cut there for good.
	/// </summary>
	protected override bool IsInPlanImpl(IUnstruckable unstruckable) {
		return unstruckable.GetUnstruckableNotations()[m_key];
	}
}

public class UnstruckPlan2 : UnstruckPlan
{
	int m_id = 0;
	
	protected override PonderateResult PonderateImpl(IUnstruckable unstruckable) {
		// Numbered entries stay out; every other entry needs a non-zero id, disc number 0 and the
		// first entry's id, or the plan aborts.
		if (!unstruckable.Number.IsEmpty) {
			return PonderateResult.Out;
		}
		int id;
		DiscTrackNumber number = unstruckable.GetUnstruckableNumber(out id);
		if ((id == 0) || (number.DiscNumber != 0)) {
			return PonderateResult.Abort;
		}
		if (m_id == 0) {
			m_id = id;
		} else if (m_id != id) {
			return PonderateResult.Abort;
		}
		return PonderateResult.In;
	}

	protected override bool SignImpl(ref int key) {
		// Always succeeds with -1, the key that selects the number pattern.
		key = -1;
		return true;
	}
}

public class UnstruckPlan3 : UnstruckPlan
{
	int m_id;
	int m_discNr;
	bool m_secondFound = false;
	
	protected override PonderateResult PonderateImpl(IUnstruckable unstruckable) {
		// Any numbered entry aborts here, and every entry needs a non-zero disc number and the
		// first entry's id; m_discNr 0 means no entry was taken yet.
		if (!unstruckable.Number.IsEmpty) {
			return PonderateResult.Abort;
		}
		int id;
		DiscTrackNumber number = unstruckable.GetUnstruckableNumber(out id);
		int discNr = number.DiscNumber;
		if (discNr == 0) {
			return PonderateResult.Abort;
		}
		if (m_discNr != 0) {
			if (m_id != id) {
				return PonderateResult.Abort;
			}
			if (m_discNr != discNr) {
				m_secondFound = true;
			}
		} else {
			m_id = id;
			m_discNr = discNr;
		}
		return PonderateResult.In;
	}

	protected override bool SignImpl(ref int key) {
		// Signs only when two different disc numbers appeared; e.g. discs 1, 1, 2 with one id sign
		// -1, while discs 1, 1 do not.
		if (m_secondFound) {
			key = -1;
			return true;
		}
		return false;
	}
}
}
