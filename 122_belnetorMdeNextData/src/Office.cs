/*
 * Keeps a base quantity for one storage location, split into batches with amounts and individual
 * serial numbers. Batch and serial keys are lowercased, so names differing only in case share one
 * entry. Clone and Merge copy or combine positions. Pull splits part of the quantity off into a
 * new position.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
	public class ChargePosition
	{
		public string Charge { get; set; }
		public decimal Menge { get; set; }
	}
	public class SerienNrPosition
	{
		public string SerienNr { get; set; }
	}

	public class MengePosition
	{
		public Dictionary<string, ChargePosition> Chargen { get; set; } = new Dictionary<string, ChargePosition>();
		public Dictionary<string, SerienNrPosition> SerienNrn { get; set; } = new Dictionary<string, SerienNrPosition>();

		public int LagerPlatzId { get; set; }
		public decimal MengeBasis { get; set; }

		public MengePosition Clone()
		{
			var retVal = new MengePosition() { LagerPlatzId = this.LagerPlatzId };
			retVal.Merge(this);
			return retVal;
		}
		/// <summary>
		/// Repeated adds for the same batch sum its amount, and each add also raises the total base
		/// quantity.
		/// </summary>
		public MengePosition AddCharge(string charge, decimal menge)
		{
			if (Chargen.ContainsKey(charge.ToLower()) == false)
				Chargen.Add(charge.ToLower(), new ChargePosition() { Charge = charge });
			Chargen[charge.ToLower()].Menge += menge;
			MengeBasis += menge;
			return this;
		}
		/// <summary>
		/// Each serial number adds exactly one base unit; a duplicate throws an ArgumentException.
		/// </summary>
		public MengePosition AddSerienNr(string seriennr)
		{
			if (SerienNrn.ContainsKey(seriennr.ToLower()))
				throw new ArgumentException("Seriennummer already exists");
			SerienNrn.Add(seriennr.ToLower(), new SerienNrPosition() { SerienNr = seriennr });
			MengeBasis += decimal.One;
			return this;
		}
		/// <summary>
		/// An unknown serial number is ignored and leaves the base quantity unchanged.
		/// </summary>
		public MengePosition RemoveSerienNr(string seriennr)
		{
			if (SerienNrn.ContainsKey(seriennr.ToLower()))
			{
				SerienNrn.Remove(seriennr.ToLower());
				MengeBasis -= decimal.One;
			}
			return this;
		}
		/// <summary>
		/// Plain quantity is added only when the source has no batches or serials, because
		/// AddCharge and AddSerienNr already raise MengeBasis. A negative source quantity removes
		/// its serials instead of adding them. The method returns the argument, not this instance.
		/// </summary>
		public MengePosition Merge(MengePosition menge)
		{
			if (!menge.Chargen.Any() && !menge.SerienNrn.Any())
				MengeBasis += menge.MengeBasis;
			foreach (var ch in menge.Chargen.Values)
			{
				AddCharge(ch.Charge, ch.Menge);
			}
			foreach (var snr in menge.SerienNrn.Values.Select(a => a.SerienNr))
			{
				if (menge.MengeBasis < decimal.Zero)
				{
					RemoveSerienNr(snr);
				}
				else
				{
					AddSerienNr(snr);
				}
			}
			return menge;
		}
		public MengePosition Pull(decimal menge)
		{
			// Asking for at least the whole quantity returns a copy and leaves this position
			// unchanged.
			if (menge >= MengeBasis)
				return Clone();

			var retVal = new MengePosition() { LagerPlatzId = this.LagerPlatzId, MengeBasis = menge };

			var restMenge = menge;
			this.MengeBasis -= menge;

			// Batches are drained in dictionary enumeration order until the requested amount is
			// covered. Drained batches stay in this position with an amount of zero.
			foreach (var ch in Chargen.Values)
			{
				if (ch.Menge >= restMenge)
				{
					ch.Menge -= restMenge;
					retVal.Chargen.Add(ch.Charge.ToLower(), new ChargePosition() { Charge = ch.Charge, Menge = restMenge });
					break;
				}
				else
				{
					retVal.Chargen.Add(ch.Charge.ToLower(), new ChargePosition() { Charge = ch.Charge, Menge = ch.Menge });
					restMenge -= ch.Menge;
					ch.Menge = 0;
				}
			}

			restMenge = menge;
			// The serials are copied into a list first because entries are removed from SerienNrn
			// inside the loop. The counter is decremented before its check, so a request of 2
			// moves two serials and a request of 0.5 moves one.
			var snrList = SerienNrn.Values.ToList();
			foreach (var snr in snrList.Select(a => a.SerienNr))
			{
				restMenge -= decimal.One;
				retVal.SerienNrn.Add(snr.ToLower(), new SerienNrPosition() { SerienNr = snr });
				this.SerienNrn.Remove(snr.ToLower());
				if (restMenge <= decimal.Zero)
				{
					break;
				}
			}

			if (!Chargen.Any() && !SerienNrn.Any())
				retVal.MengeBasis = menge;
			return retVal;
		}
	}
}
