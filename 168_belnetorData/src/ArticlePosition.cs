/*
 * Tracks a stock quantity at one storage location, split into batches and serial numbers.
 * MengePosition keeps MengeBasis as the running total: AddCharge adds the given amount,
 * AddSerienNr adds one and RemoveSerienNr subtracts one. Both dictionaries are keyed by the
 * lowercased name, so matching ignores case while the first spelling is kept. Merge folds another
 * position into this one, Clone builds a copy through Merge, and Pull moves part of the quantity
 * into a new position.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Data
{
    /// <summary>
    /// One batch entry: its original spelling, its quantity and optional dates and release status;
    /// MengePosition's add and pull methods change Menge.
    /// </summary>
    public class ChargePosition
    {
        public string Charge { get; set; } = "";
        public decimal Menge { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public DateTime? ErstelltDatum { get; set; }
        public short? Freigabestatus { get; set; }
    }

    public class SerienNrPosition
    {
        public string SerienNr { get; set; } = "";
    }

    public class MengePosition
    {
        /// <summary>
        /// Keyed by the lowercased batch name.
        /// </summary>
        public Dictionary<string, ChargePosition> Chargen { get; set; } = new Dictionary<string, ChargePosition>();
        /// <summary>
        /// Keyed by the lowercased serial number.
        /// </summary>
        public Dictionary<string, SerienNrPosition> SerienNrn { get; set; } = new Dictionary<string, SerienNrPosition>();
        public int LagerPlatzId { get; set; }
        /// <summary>
        /// Total quantity; batch amounts and the count of serial numbers both feed into it.
        /// </summary>
        public decimal MengeBasis { get; set; }

        /// <summary>
        /// Copies through Merge, so the quantity, batches and serials carry over; LagerPlatzId is
        /// copied too.
        /// </summary>
        public MengePosition Clone()
        {
            var res = new MengePosition() { LagerPlatzId = this.LagerPlatzId };
            res.Merge(this);
            return res;
        }
        public MengePosition AddCharge(string charge, decimal menge)
        {
            // "AB1" and later "ab1" go to the same entry, and Charge keeps "AB1"; a negative
            // amount lowers both the batch and the total.
            if (!Chargen.ContainsKey(charge.ToLower()))
                Chargen.Add(charge.ToLower(), new ChargePosition() { Charge = charge });

            Chargen[charge.ToLower()].Menge = Chargen[charge.ToLower()].Menge + menge;
            this.MengeBasis = this.MengeBasis + menge;
            return this;
        }

        public MengePosition AddSerienNr(string seriennr)
        {
            // The duplicate check ignores case and throws before anything is changed.
            if(SerienNrn.ContainsKey(seriennr.ToLower()))
            {
                throw new ArgumentException("Seriennummer already exists");
            }
            SerienNrn.Add(seriennr.ToLower(), new SerienNrPosition() { SerienNr = seriennr });
            this.MengeBasis = this.MengeBasis + 1;
            return this;
        }

        public MengePosition RemoveSerienNr(string seriennr)
        {
            // An unknown serial is ignored, and MengeBasis stays as it is.
            if (SerienNrn.ContainsKey(seriennr.ToLower()))
            {
                SerienNrn.Remove(seriennr.ToLower());
                this.MengeBasis = this.MengeBasis - 1;
            }
            return this;
        }

        /// <summary>
        /// Plain quantity is added only when the source has no batches or serials. Otherwise
        /// AddCharge and AddSerienNr supply it, each added serial raising MengeBasis by one. Returns
        /// the argument, not this.
        /// </summary>
        public MengePosition Merge(MengePosition menge)
        {
            if (!menge.Chargen.Any() && !menge.SerienNrn.Any())
                this.MengeBasis += menge.MengeBasis;

            foreach (var c in menge.Chargen.Values)
            {
                this.AddCharge(c.Charge, c.Menge);
            }
            foreach (var c in menge.SerienNrn.Values)
            {
                // If the source has a negative MengeBasis, its serials are removed from this
                // position; otherwise they are added, and an existing serial throws after the
                // batches have already been merged.
                if (menge.MengeBasis < 0)
                {
                    RemoveSerienNr(c.SerienNr);
                }
                else
                {
                    AddSerienNr(c.SerienNr);
                }
            }
            return menge;
        }

        public MengePosition Pull(decimal menge)
        {
            // An amount at or above the total returns a copy, and this position is left as it was.
            if (menge >= MengeBasis)
                return Clone();

            MengePosition res = new MengePosition() { LagerPlatzId = LagerPlatzId, MengeBasis = menge };
            var pullM = menge;
            this.MengeBasis = this.MengeBasis - menge;
            // Batches are drained in dictionary order until the amount is covered. With A=3, B=5
            // and a pull of 4, A drops to 0 but stays as an entry, B drops to 4, and res gets A 3
            // and B 1.
            foreach (var c in Chargen.Values)
            {
                if (c.Menge >= pullM)
                {
                    c.Menge -= pullM;
                    // AddCharge also raises res.MengeBasis, which is set back to menge after the
                    // batch loop.
                    res.AddCharge(c.Charge, pullM);
                    break;
                }
                res.AddCharge(c.Charge, c.Menge);
                pullM -= c.Menge;
                c.Menge = 0;
            }

            res.MengeBasis = menge;
            // The counter starts again from the full amount for the serial loop; the serials moved
            // here do not lower this.MengeBasis a second time, because that was already done
            // before the batch loop.
            pullM = menge;
            // ToList copies the values so entries can be removed during the loop. One serial moves
            // per unit until the counter reaches zero, so at least one moves whenever any exist,
            // even for an amount of 0.5.
            foreach (var sn in SerienNrn.Values.ToList())
            {
                pullM--;

                res.SerienNrn.Add(sn.SerienNr.ToLower(), new SerienNrPosition() { SerienNr = sn.SerienNr });
                SerienNrn.Remove(sn.SerienNr.ToLower());
                if (pullM <= 0)
                    break;

            }
            // nur wenn keines vorhanden keine Menge ausweisen
            if (!Chargen.Any() && !SerienNrn.Any())
                res.MengeBasis = menge;

            return res;
        }

    }
}
