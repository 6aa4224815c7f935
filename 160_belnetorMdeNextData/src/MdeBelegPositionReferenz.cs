/*
 * Holds one reference of an MDE document position together with its batches, serial numbers,
 * pallets and parcels, and keeps those child lists consistent with it. SetMenge and
 * ToMengePosition convert between this tree and a MengePosition quantity, SetSollReferenz copies
 * reference data from a target entry, and ResetMenge empties the batch and serial lists.
 * UpdateKeys pushes this entry's key values down into the children and numbers them by list
 * position, so it has to run after the child lists are final and before they are stored. Clone
 * copies the four child lists one level deep.
 */
using belnetor.Data;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Serialization;

namespace belnetor.MdeNext.Data;
/// <summary>
/// The child lists, Parent, ReferenceObject and Parameters are marked SqlIgnoreProperty, so only
/// the scalar key and column properties map to the table.
/// </summary>
[SqlTableInstruction("abaMdeBelegePositionenReferenz")]
public class MdeBelegPositionReferenz
{
    [SqlIgnoreProperty]
    [JsonIgnore]
    public MdeBelegPosition Parent { get; set; }

    [SqlIgnoreProperty]
    public object ReferenceObject { get; set; } = null!;

    /// <summary>
    /// Open quantity with null treated as 0: for Menge 10 and MengeVerarbeitet 4 it is 6, and it
    /// turns negative when more was processed than requested.
    /// </summary>
    [SqlIgnoreProperty]
    public decimal RestMenge => (Menge ?? 0) - (MengeVerarbeitet ?? 0);

    /// <summary>
    /// Copies the reference and cost fields from sollRef, including the ReferenzBelPosID and
    /// ReferenzBelPosStID keys; Mandant, SessionID, MdeBelID, MdeBelPosID, MachineID and all
    /// quantities stay as they were.
    /// </summary>
    public void SetSollReferenz(MdeBelegPositionReferenz sollRef)
    {
        this.ReferenzBelID = sollRef.ReferenzBelID;
        this.ReferenzBelPosID = sollRef.ReferenzBelPosID;
        this.ReferenzBelPosStID = sollRef.ReferenzBelPosStID;
        this.Referenznummer = sollRef.Referenznummer;
        this.ReferenzTyp = sollRef.ReferenzTyp;
        this.VorPosID = sollRef.VorPosID;
        this.Liefertermin = sollRef.Liefertermin;
        this.Kostenstelle = sollRef.Kostenstelle;
        this.Kostentraeger = sollRef.Kostentraeger;
        this.BelPosIdELBELOR = sollRef.BelPosIdELBELOR;
    }

    public MdeBelegPositionReferenz Clone()
    {
        // MemberwiseClone shares Parent, ReferenceObject and the Parameters dictionary with the
        // original, so the four child lists are replaced with new lists of cloned items.
        var tmp = (MdeBelegPositionReferenz)MemberwiseClone();

        tmp.Chargen = new List<MdeBelegPositionReferenzCh>();
        tmp.Serien = new List<MdeBelegPositionReferenzSn>();
        tmp.Paletten = new List<MdeBelegPositionReferenzPal>();
        tmp.Collies = new List<MdeBelegPositionReferenzColli>();

        foreach (var ch in Chargen)
        {
            // Batch clones are themselves memberwise, so each copied batch still shares its
            // Analysen and Collies lists with the original batch.
            tmp.Chargen.Add(ch.Clone());
        }

        foreach (var sn in Serien)
        {
            tmp.Serien.Add(sn.Clone());
        }

        foreach (var pal in Paletten)
        {
            tmp.Paletten.Add(pal.Clone());
        }

        foreach (var colli in Collies)
        {
            tmp.Collies.Add(colli.Clone());
        }

        return tmp;
    }

    /// <summary>
    /// Setzt die Keys aller untergeordneten Einträge (Chargen, Analysen, Serien, Paletten, Collies) anhand dieser Referenz.
    /// </summary>
    public void UpdateKeys()
    {
        // Children are numbered from 1 in list order on every call, so reordering or removing an
        // entry renumbers the entries after it.
        int idx = 0;
        foreach (var item in Chargen)
        {
            idx++;
            item.Mandant = Mandant;
            item.MdeBelID = MdeBelID;
            item.MachineID = MachineID;
            item.SessionID = SessionID;

            item.MdeBelPosID = MdeBelPosID;
            item.ReferenzBelPosID = ReferenzBelPosID;
            item.ReferenzBelPosStID = ReferenzBelPosStID;

            item.MdeBelPosChID = idx;

            int chIdx = 0;

            // A null Analysen list is replaced by an empty one so the loop below can run.
            if (item.Analysen == null)
                item.Analysen = new List<MdeBelegPositionReferenzChAnalyse>();

            foreach (var analyse in item.Analysen)
            {
                chIdx++;
                analyse.Mandant = Mandant;
                analyse.MdeBelID = MdeBelID;
                analyse.MachineID = MachineID;
                analyse.SessionID = SessionID;

                analyse.MdeBelPosID = MdeBelPosID;
                analyse.ReferenzBelPosID = ReferenzBelPosID;
                analyse.ReferenzBelPosStID = ReferenzBelPosStID;

                // Takes the batch number assigned just above, so this nested loop has to stay
                // after that assignment.
                analyse.MdeBelPosChID = item.MdeBelPosChID;
                // Analysis numbers restart at 1 for each batch.
                analyse.AnalyseID = chIdx;
            }
        }

        idx = 0;
        foreach (var item in Serien)
        {
            idx++;
            item.Mandant = Mandant;
            item.MdeBelID = MdeBelID;
            item.MachineID = MachineID;
            item.SessionID = SessionID;

            item.MdeBelPosID = MdeBelPosID;
            item.ReferenzBelPosID = ReferenzBelPosID;
            item.ReferenzBelPosStID = ReferenzBelPosStID;

            item.MdeBelPosSnID = idx;
        }

        idx = 0;
        foreach (var item in Paletten)
        {
            idx++;
            item.Mandant = Mandant;
            item.MdeBelID = MdeBelID;
            item.MachineID = MachineID;
            item.SessionID = SessionID;

            item.MdeBelPosID = MdeBelPosID;
            item.ReferenzBelPosID = ReferenzBelPosID;
            item.ReferenzBelPosStID = ReferenzBelPosStID;

            item.MdeBelPosPalID = idx;

            int colliIdx = 0;

            foreach (var colli in item.Collies)
            {
                // Worked case for the fill below: parcels with IDs 0 and 5 on one pallet; the
                // first gets Max(1, 5 + 1) = 6, the second keeps 5.
                colliIdx++;
                colli.Mandant = Mandant;
                colli.MdeBelID = MdeBelID;
                colli.MachineID = MachineID;
                colli.SessionID = SessionID;

                colli.MdeBelPosID = MdeBelPosID;
                colli.ReferenzBelPosID = ReferenzBelPosID;
                colli.ReferenzBelPosStID = ReferenzBelPosStID;
                // Taken from the pallet number assigned just above, so it follows any renumbering
                // of the pallets.
                colli.MdeBelPosPalID = item.MdeBelPosPalID;

                // Parcel IDs on a pallet are kept when already positive and only filled when 0 or
                // less, with a number above every ID already on the pallet.
                if (colli.MdeBelPosPalColliID <= 0)
                    colli.MdeBelPosPalColliID = Math.Max(colliIdx, item.Collies.Max(c => c.MdeBelPosPalColliID) + 1);
            }
        }

        idx = 0;
        foreach (var item in Collies)
        {
            idx++;
            item.Mandant = Mandant;
            item.MdeBelID = MdeBelID;
            item.MachineID = MachineID;
            item.SessionID = SessionID;

            item.MdeBelPosID = MdeBelPosID;
            item.ReferenzBelPosID = ReferenzBelPosID;
            item.ReferenzBelPosStID = ReferenzBelPosStID;

            // Parcels held directly by the reference are always numbered by position, independent
            // of the parcels on the pallets.
            item.ReferenzColliID = idx;
        }
    }

    /// <summary>
    /// Setzt die Mengen in der Referenz und allen untergeordneten Referenzgegenstände auf 0.
    /// </summary>
    public void ResetMenge()
    {
        // Only Menge, MengeBasis and the batch and serial lists are reset; MengeVerarbeitet,
        // Paletten and Collies are left as they are.
        Menge = 0;
        MengeBasis = 0;

        Chargen = new List<MdeBelegPositionReferenzCh>();
        Serien = new List<MdeBelegPositionReferenzSn>();
    }

    /// <summary>
    /// Setzt die Referenz ausschließlich auf die Daten in der Menge.
    /// </summary>
    /// <param name="menge"></param>
    public void SetMenge(MengePosition menge)
    {
        // Parent must be set, since Menge is derived through Parent.MengenCalculator from the base
        // quantity and the parent's MengeArt, with a null MengeArt passed as 0.
        MengeBasis = menge.MengeBasis;
        Menge = Parent.MengenCalculator.GetMenge(
            menge.MengeBasis,
            Parent.MengeArt ?? 0,
            false);

        //Alle Gegenstände/Chargen die in dieser Menge nicht mehr auftauchen, auf null setzen
        Chargen.ForEach(a =>
        {
            // Existing batches are zeroed rather than removed so that an entry matched again below
            // keeps its other values, such as Verfallsdatum and Analysen.
            a.Menge = 0;
        });

        foreach (ChargePosition ch in menge.Chargen.Values)
        {
            // Batches are matched ignoring case: for existing A with 5 and B with 3 and an
            // incoming a with 2, A ends at 2 and B at 0.
            var existingCh = Chargen.FirstOrDefault(a => a.Charge.ToLower() == ch.Charge.ToLower()); //Eindeutig

            if (existingCh == null)
                Chargen.Add(new MdeBelegPositionReferenzCh()
                {
                    Charge = ch.Charge,
                    Menge = ch.Menge
                });
            else
                existingCh.Menge += ch.Menge;
        }

        // Removes every batch left at 0 or null, which in the example drops B, and also any new
        // batch that arrived with quantity 0.
        Chargen.Where(a => (a.Menge ?? 0) == 0).ToList().ForEach(a => Chargen.Remove(a));
        // Serial numbers are replaced wholesale rather than merged.
        Serien.Clear();

        foreach (var sn in menge.SerienNrn.Values)
        {
            Serien.Add(new MdeBelegPositionReferenzSn()
            {
                Seriennummer = sn.SerienNr
            });
        }
    }

    /// <summary>
    /// Konvertiert die Referenz in einen MengePosition
    /// </summary>
    /// <returns></returns>
    public MengePosition ToMengePosition()
    {
        // A null MengeBasis becomes 0 here and is then derived further down.
        var retVal = new MengePosition()
        {
            MengeBasis = MengeBasis ?? 0
        };

        foreach (var ch in Chargen)
        {
            // Keys are the lowercased batch names, matching the case-insensitive lookup in
            // SetMenge.
            retVal.Chargen.Add(
                ch.Charge.ToLower(),
                new ChargePosition()
                {
                    Charge = ch.Charge,
                    Menge = ch.Menge ?? 0
                });
        }

        foreach (var sn in Serien)
        {
            retVal.SerienNrn.Add(
                sn.Seriennummer.ToLower(),
                new SerienNrPosition()
                {
                    SerienNr = sn.Seriennummer
                });
        }

        // Without a positive base quantity, the larger of the summed batch quantities and the
        // serial count is used; batches of 3 and 2 with 4 serials give 5.
        if (retVal.MengeBasis <= 0)
        {
            var chargenMenge = retVal.Chargen.Values.Sum(a => a.Menge);
            var serienMenge = retVal.SerienNrn.Count();

            retVal.MengeBasis = (chargenMenge >= serienMenge) ? chargenMenge : serienMenge;
        }

        return retVal;
    }

    #region Keys

    /// <summary>
    ///  MdeBelegPositionenReferenzTableIDKey
    /// </summary>
    [Key]
    public short Mandant { get; set; }

    /// <summary>
    ///  MdeBelegPositionenReferenzTableIDKey
    /// </summary>
    [Key]
    public int SessionID { get; set; }

    /// <summary>
    ///  MdeBelegPositionenReferenzTableIDKey
    /// </summary>
    [Key]
    public long MdeBelID { get; set; }

    /// <summary>
    ///  MdeBelegPositionenReferenzTableIDKey
    /// </summary>
    [Key]
    public int MdeBelPosID { get; set; }

    /// <summary>
    ///  MdeBelegPositionenReferenzTableIDKey
    /// </summary>
    [Key]
    public int ReferenzBelPosID { get; set; }
    #endregion

    #region Column Properties
    public decimal? Menge { get; set; }
    public decimal? MengeBasis { get; set; }
    public decimal? MengeVerarbeitet { get; set; }
    public int? VorPosID { get; set; }
    public DateTime? Liefertermin { get; set; }
    public string? Kostenstelle { get; set; }
    public string? Kostentraeger { get; set; }
    public string? MdeFehler { get; set; }
    public int? BelPosIdELBELOR { get; set; }
    public int? ReferenzBelID { get; set; }
    public string? ReferenzA0Empfaenger { get; set; }
    public int? ReferenzA1AdressNr { get; set; }
    public string? Referenznummer { get; set; }
    public string? ReferenzTyp { get; set; }
    /// <summary>
    /// Stored as a short flag; IstVerarbeitetBool maps it to a bool.
    /// </summary>
    public short IstVerarbeitet { get; set; }

    [SqlIgnoreProperty]
    public bool IstVerarbeitetBool
    {
        // Only -1 reads as true; 0 and any other value, such as 1, read as false.
        get { return IstVerarbeitet == -1; }
        set
        {
            if (value)
            {
                IstVerarbeitet = -1;
            }
            else
            {
                IstVerarbeitet = 0;
            }
        }
    }

    [Key]
    public int ReferenzBelPosStID { get; set; } //1.4.1
    #endregion

    #region Not Mapped

    /// <summary>
    /// The child lists start empty and live only in memory; UpdateKeys gives their entries the keys
    /// they need before they are stored.
    /// </summary>
    [SqlIgnoreProperty]
    public List<MdeBelegPositionReferenzCh> Chargen { get; set; } = new List<MdeBelegPositionReferenzCh>();

    [SqlIgnoreProperty]
    public List<MdeBelegPositionReferenzSn> Serien { get; set; } = new List<MdeBelegPositionReferenzSn>();

    [SqlIgnoreProperty]
    public List<MdeBelegPositionReferenzPal> Paletten { get; set; } = new();

    [SqlIgnoreProperty]
    public List<MdeBelegPositionReferenzColli> Collies { get; set; } = new();

    [SqlIgnoreProperty]
    public Dictionary<string, object> Parameters { get; private set; } = new();

    [Key]
    public string MachineID { get; set; } = "";
    #endregion
}
