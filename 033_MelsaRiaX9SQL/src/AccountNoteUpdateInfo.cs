/*
 * Holds the values of one account note update and builds display text from the note and its
 * posting time; both constructors set Reservation to NoRequirement.
 */
using MelsaRia.Internal.Extensions;
using System;
using System.Linq;

namespace MelsaRia.X9SQL
{
    public class AccountNoteUpdateInfo
    {
		public Int64? ItemAccountID
		{
			get;
			set;
		}
		public Int64? AccountNoteID
		{
			get;
			set;
		}
		public EReservation Reservation
		{
			get;
			set;
		}
		public DateTime? PostingNoteDateTime
		{
			get;
			set;
		}
		public EPostingNoteStatus? PostingNoteStatus
		{
			get;
			set;
		}
		public String Note
		{
			get;
			set;
		}
		/// <summary>
		/// Returns an empty string when Note is null; otherwise it appends either the posting time
		/// or "not posted". Assigning to this property has no effect.
		/// </summary>
		public String PostingNoteText
		{
			get
			{
				if(Note == null)
				{
					return ("");
				}
				if (!PostingNoteDateTime.IsEmpty())
					return (String.Format("{0} (Memo posted at {1})", Note, PostingNoteDateTime));
				else
				return (String.Format("{0} (Memo not posted)", Note));
			}
			set {}
		}
		private void Init()
		{
			Reservation = EReservation.NoRequirement;
		}
		public AccountNoteUpdateInfo()
		{
			Init();
		}
		/// <summary>
		/// Copies only Note and PostingNoteDateTime; both IDs and the status stay null.
		/// </summary>
		public AccountNoteUpdateInfo(AccountNoteUpdateInfo from)
		{
			Init();
			Note = from.Note;
			PostingNoteDateTime = from.PostingNoteDateTime;
		}
	}
}
