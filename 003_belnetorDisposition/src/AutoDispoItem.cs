/*
 * Models one node in a tree of disposition orders for an article, variant and location, with
 * Parent and SubItems linking it to its components. The quantity methods walk the tree downwards:
 * each child's share is the parent quantity times the child's Menge divided by its
 * UmrechnungsFaktor, and each node adds its SchwundSatz percentage. SetMengeNichtVerfuegbar
 * reverses that scaling up to the root and then pushes the result back down. Clone and SetNewKeys
 * together turn a template tree into an independent copy with fresh Guids.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Shared.Data;

namespace belnetor.Disposition
{
	public class AutoDispoItem
	{
		public Guid InternalId { get; set; }
		public Guid? InternalParentId { get; set; }
		public Guid HauptId { get; set; }

		public short Mandant { get; set; }
		public string Standort { get; set; }

		public string Artikelnummer { get; set; }
		public int? AuspraegungID { get; set; }
		public string Variante { get; set; }
		public string Matchcode { get; set; }
		public decimal? Sollmenge { get; set; }
        public decimal? SchwundSatz { get; set; }
        public decimal? MengeGedeckt { get; set; }
		public decimal? MengeFromBestand { get; set; }
        public decimal? Menge { get; set; }
        public decimal? SicherheitsMengeBedarf { get; set; }
        public decimal? NichtVerfuegbar { get; set; }
		private decimal? _umrechnungsFaktor;
		public decimal? UmrechnungsFaktor
		{
			get { return _umrechnungsFaktor; }
			// Null or 0 is stored as 1, so the factor can always be used as a divisor when
			// quantities are scaled for children.
			set { _umrechnungsFaktor = (value.GetValueOrDefault() == 0) ? 1 : value; }
		}
		public DateTime? Sollstarttermin { get; set; }
		public DateTime? Sollendetermin { get; set; }
		private short _beschaffungszyklus;
		public short? Beschaffungszyklus
		{
			// The getter writes 1 into the field when it holds 0, which is also what a null
			// assignment stores. The value read is therefore never 0, and stepping dates by this
			// many days always moves forward.
			get { if (_beschaffungszyklus == 0) _beschaffungszyklus = 1; return _beschaffungszyklus; }
			set { _beschaffungszyklus = value ?? 0; }
		}
        private short _planungszyklus;
        public short? Planungszyklus
        {
            get { if (_planungszyklus == 0) _planungszyklus = 1; return _planungszyklus; }
            set { _planungszyklus = value ?? 0; }
        }
        public int? FaEbene { get; set; }
		public short? Wiederbeschaffungszeit { get; set; }
		public int? Prioritaet { get; set; }
		public DateTime? WiederVerfuegbarDatum { get; set; }
		public string Meldung { get; set; }
		public DateTime? PpsRessourceErsetztDatum { get; set; }
		public short Lagerfuehrung { get; set; }

		[SqlIgnoreProperty]
		public string Produktgruppe { get; set; }
		[SqlIgnoreProperty]
		public DateTime? DisponierenHorizont { get; set; }
		[SqlIgnoreProperty]
		public int Prio
		{
			// Items with a PpsRessourceErsetztDatum sort first at 0, and items without a
			// Prioritaet sort last at int.MaxValue. The manager orders by this value in ascending
			// order.
			get { if (PpsRessourceErsetztDatum != null) return 0; else return Prioritaet ?? int.MaxValue; }
		}
		[SqlIgnoreProperty]
		public decimal? UnterdeckungRWDatum { get; set; }
		[SqlIgnoreProperty]
		public AutoDispoItem Parent { get; private set; }
		[SqlIgnoreProperty]
		public AutoDispoItemCollection SubItems { get; private set; } = new AutoDispoItemCollection();

		public AutoDispoItem Clone(AutoDispoItem parent)
		{
			// MemberwiseClone is shallow, so until the next line the clone still shares the
			// source's SubItems. BestaendeReserved stays shared with the source.
			var clone = (AutoDispoItem)this.MemberwiseClone();
			clone.Parent = parent;
			clone.SubItems = clone.SubItems.Clone(clone);
			return clone;
		}

		public void SetNewKeys()
		{
			HauptId = Guid.NewGuid();
			InternalId = Guid.NewGuid();
			// Passing the new ids down keeps every child's HauptId and InternalParentId consistent
			// with the re-keyed root.
			SubItems.SetNewKeys(HauptId, InternalId);
		}

		internal void AddSubItem(AutoDispoItem item)
		{
			// A row whose parent is deeper in the tree is found by InternalParentId among the
			// existing subitems. The parent must therefore be added before its children.
			if (item.InternalParentId != InternalId)
			{
				var parent = SubItems.GetById(item.InternalParentId.GetValueOrDefault());
				item.Parent = parent;
				parent.SubItems.Add(item);
			}
			else
			{
				item.Parent = this;
				SubItems.Add(item);
			}

		}
		internal void SetNewKeys(Guid hauptId, Guid? parentId)
		{
			HauptId = hauptId;
			InternalParentId = parentId;
			InternalId = Guid.NewGuid();
			SubItems.SetNewKeys(hauptId, InternalId);
		}
		internal void SetSollEndTermin(DateTime sollEndTermin)
		{
			Sollendetermin = sollEndTermin;
			// For example, an end date of the 10th with Wiederbeschaffungszeit 3 gives a start of
			// the 7th. Each child then ends on the 7th, and a child with 2 days starts on the 5th.
			Sollstarttermin = sollEndTermin.AddDays(-1 * (Wiederbeschaffungszeit ?? 0));

			foreach (var item in SubItems)
			{
				item.SetSollEndTermin(Sollstarttermin ?? DateTime.Now);
			}

			// The clamp runs after the children were scheduled from the unclamped start, so only
			// this node's end date is raised and the start may remain in the past.
			if (Sollendetermin < DateTime.Today)
				Sollendetermin = DateTime.Today;
		}
		internal void SetSollMenge(decimal menge)
		{
            // For example, 100 with SchwundSatz 5 becomes 105. A child with Menge 2 and factor 1
            // then gets 210 before its own scrap is added.
            if (SchwundSatz != null)
                menge += menge * (decimal)SchwundSatz / 100;
            Sollmenge = menge;
			// Children with null or non-positive Menge are left untouched, because a comparison
			// with null is false.
			foreach (var item in SubItems.Where(i => i.Menge > 0))
			{
				item.SetSollMenge(menge * (item.Menge ?? 0) / (item.UmrechnungsFaktor ?? 1));
			}
		}
		internal void SetMengeNichtVerfuegbar(decimal menge, string meldung = null)
		{
			if (string.IsNullOrWhiteSpace(meldung))
				meldung = $"{Standort} {Artikelnummer}:{AuspraegungID} {Matchcode} ist nicht verfügbar";

			Meldung = meldung;

            // This divides out the scrap that the downward pass adds. The next line converts to
            // parent units by multiplying by UmrechnungsFaktor and dividing by Menge. For example,
            // a child short by 210 with Menge 2 and factor 1 passes 105 up. A root with
            // SchwundSatz 5 turns that into 100, and the downward pass then stores 105 again.
            if (SchwundSatz != null)
                menge = menge / (1 + (decimal)SchwundSatz / 100);

            // Meldung is written only on the nodes along the path to the root. The downward pass
            // sets NichtVerfuegbar on every node below the root.
            if (Parent != null)
				Parent.SetMengeNichtVerfuegbar(menge * (UmrechnungsFaktor ?? 0) / (Menge ?? 0), meldung);
			else
				SetMengenichtVerfuegbarFromParent(menge, meldung);
		}
		private void SetMengenichtVerfuegbarFromParent(decimal menge, string meldung)
		{
            if (SchwundSatz != null)
                menge += menge * (decimal)SchwundSatz / 100;

            NichtVerfuegbar = menge;

			foreach (var item in SubItems.Where(i => i.Menge > 0))
			{
				item.SetMengenichtVerfuegbarFromParent(menge * (item.Menge ?? 0) / (item.UmrechnungsFaktor ?? 1), meldung);
			}
		}
		internal void AddMengeGedeckt(decimal gedeckt)
		{
            if (SchwundSatz != null)
                gedeckt += gedeckt * (decimal)SchwundSatz / 100;

            // Coverage accumulates across calls rather than replacing the earlier value, and each
            // child receives its scaled share.
            MengeGedeckt = (MengeGedeckt ?? 0) + gedeckt;

            foreach (var item in SubItems.Where(i => i.Menge > 0))
			{
				item.AddMengeGedeckt(gedeckt * (item.Menge ?? 0) / (item.UmrechnungsFaktor ?? 1));
			}
		}

		[SqlIgnoreProperty]
		internal BestandCollection BestaendeReserved { get; private set; }
		internal void AddMengeFromBestand(List<BestandItem> bestaende)
		{
			// MengeFromBestand is recomputed from the whole reserved collection, but children only
			// receive the newly added sum. Unlike AddMengeGedeckt, no scrap is added before that
			// share is passed down.
			var menge = bestaende.Sum(b => b.Menge);
			if(BestaendeReserved == null)
				BestaendeReserved = new BestandCollection(CollectionKey);
			BestaendeReserved.AddBestaende(bestaende);

			MengeFromBestand = BestaendeReserved.Sum(x => x.Value.Menge);

			foreach (var item in SubItems.Where(i => i.Menge > 0))
			{
				item.AddMengeGedeckt(menge * (item.Menge ?? 0) / (item.UmrechnungsFaktor ?? 1));
			}
		}

		/// <summary>
		/// Gives how much of the parent's quantity this node's coverage represents, which is the
		/// inverse of the downward scaling. For example, covered 210 with no scrap, factor 1 and
		/// Menge 2 gives 105. A Menge of 0 or null returns 0.
		/// </summary>
		internal decimal GetParentMengeCovered()
		{
			if ((Menge ?? 0) == 0)
				return 0;

			decimal res = ((MengeFromBestand ?? 0) + (MengeGedeckt ?? 0));
            if (SchwundSatz != null)
                res = res / (1 + (decimal)SchwundSatz / 100);

            return  res * (UmrechnungsFaktor ?? 0) / (Menge ?? 1);
		}

		internal void SetFaEbene(int faebene)
		{
			FaEbene = faebene;
			// Children are numbered one deeper than their parent, so FaEbene is the depth from the
			// node where the call started.
			foreach (var item in SubItems)
				item.SetFaEbene(faebene + 1);
		}

		[SqlIgnoreProperty]
		public bool DistributeBestandSkiped
		{
			get
			{
				return _betandSkiped;
			}
			set
			{
				_betandSkiped = value;
				// Setting the flag propagates it to the whole subtree.
				foreach(var subItem in SubItems)
					subItem.DistributeBestandSkiped = value;
			}
		}

        [SqlIgnoreProperty]
        public bool SwitchAuftrag { get; set; }

	    private bool _betandSkiped;
		private string _collectionKey;
		[SqlIgnoreProperty]
		internal string CollectionKey
		{
			get
			{
				// The key is built once, as lowercase trimmed article:variant:location, and then
				// cached. Later changes to these properties do not change the key.
				if (string.IsNullOrWhiteSpace(_collectionKey))
					_collectionKey = $"{Artikelnummer.Trim()}:{AuspraegungID}:{Standort.Trim()}".ToLower();
				return _collectionKey;
			}
		}

		[SqlIgnoreProperty]
		internal AutoDispoItem HauptItem
		{
			get
			{
				var mainNode = this;
				while(mainNode.Parent != null)
					mainNode = mainNode.Parent;
				return mainNode;
			}
		}

		[SqlIgnoreProperty]
		public bool HasWiederVerfuegbarDatum
		{
			get
			{
				// Searches the subtree depth-first and stops at the first node that has a date.
				if (WiederVerfuegbarDatum != null)
					return true;

				foreach (var item in this.SubItems)
					if(item.HasWiederVerfuegbarDatum)
						return true;

				return false;
			}
		}

		[SqlIgnoreProperty]
		public decimal MengeBasisRequired
		{
			get
			{
				// Open requirement after stock and coverage are subtracted. It is negative when
				// the node is over-covered.
				return (Sollmenge ?? 0) - (MengeFromBestand ?? 0) - (MengeGedeckt ?? 0);
			}
		}

        [SqlIgnoreProperty]
        public bool IsPpsAbgangKorrektur { get; set; } = false;
        public short HerkunftTyp { get; set; }
    }
}
