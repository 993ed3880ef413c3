/*
 * Contracts for entries that expose notation bit sets and an identified number, and for plans that
 * weigh each entry as In, Out or Abort, then sign one key.
 */
using System.Collections;

namespace HTMP3L
{
	public interface IUnstruckable
	{
		DiscTrackNumber Number { get; }
		BitArray GetNotations();
		BitArray GetUnstruckableNotations();
		DiscTrackNumber GetUnstruckableNumber ( out int id );
	}
	public interface IUnstruckPlan
	{
		bool IsInPlan ( IUnstruckable unstruckable );

		PonderateResult Ponderate ( IUnstruckable unstruckable );
		bool Sign ( ref int key );
	}

	public enum PonderateResult { In, Out, Abort }
}
