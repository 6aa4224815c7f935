/*
 * Holds one header record for a Gelangensbestaetigung: the Mandant id, an account with its
 * matchcode, an address and Anschrift, a DatumVon to DatumBis range, a status date and editor, and
 * a list of position records. Each of the three constructors creates an empty Positionen list, so
 * the list is never null after construction. Only the four-argument constructor fills the account,
 * the dates and the status fields, and it reads the editor from the Mandant's current user.
 */
using System;
using System.Collections.Generic;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.Entities
{
	public class GelangensbestaetigungItem
	{
		public int Id { get; set; }

		public Int16 Mandant { get; set; }

		public string Absender { get; set; }

		public DateTime StatusDatum { get; set; }

		public string StatusBearbeiter { get; set; }

		public string Kto { get; set; }

		public string KtoMatchcode { get; set; }

		public int Adresse { get; set; }

		public string Anschrift { get; set; }

		public DateTime DatumVon { get; set; }

		public DateTime DatumBis { get; set; }

		/// <summary>
		/// Tagged SqlIgnoreProperty, which sets this list apart from the scalar properties above;
		/// callers fill it in memory.
		/// </summary>
		[SqlIgnoreProperty]
		public List<GelangensbestaetigungPosItem> Positionen { get; set; }

		
		public GelangensbestaetigungItem()
		{ 
			Positionen = new List<GelangensbestaetigungPosItem>();
		}

		public GelangensbestaetigungItem(Mandant mandant)
		{ 
			Mandant = mandant.Id;
			Positionen = new List<GelangensbestaetigungPosItem>();
		}

		public GelangensbestaetigungItem(Mandant mandant, string kto, DateTime datumVon, DateTime datumBis)
		{ 
			this.Mandant = mandant.Id;
			this.Kto = kto;
			this.DatumVon = datumVon;
			this.DatumBis = datumBis;
			// Throws if the Mandant has no Benutzer, because the name is read without a check.
			this.StatusBearbeiter = mandant.Benutzer.Name;
			// Local time, not UTC, so the stamp depends on the machine's clock and time zone.
			this.StatusDatum = System.DateTime.Now;
			Positionen = new List<GelangensbestaetigungPosItem>();
		}
	}
}
