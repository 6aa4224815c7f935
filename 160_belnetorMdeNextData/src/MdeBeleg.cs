/*
 * MdeBeleg is a record keyed by MachineID, Mandant, SessionID and MdeBelID, with flag columns
 * stored as short values (-1 for true, 0 for false) and bool wrappers over them. It owns lists of
 * load carriers, images and positions, and positions can nest through SubPositionen. UpdateKeys
 * copies the header key onto every child and renumbers all positions, so call it after adding or
 * moving children. SetSollBeleg copies the reference and recipient data from another MdeBeleg.
 * DeletePosition removes a position along with positions scanned on the same shipping unit, then
 * removes any KommissionierungStart/KommissionierungEnde pairs left with nothing between them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Serialization;

using belnetor.Data;
namespace belnetor.MdeNext.Data;

[SqlTableInstruction("abaMdeBelege", "MDE-Beleg")]
public class MdeBeleg : UserDefinedFieldEntityBase
{
    public override string UserDefinedFieldsClassName => "MDE-Beleg";

    /// <summary>
    /// The four Key properties form a composite key, and UpdateKeys copies all of them onto the
    /// child rows.
    /// </summary>
    [Key] public string MachineID { get; set; } = "";
    [Key] public short Mandant { get; set; }
    [Key] public int SessionID { get; set; }
    [Key] public long MdeBelID { get; set; }
    public string MdeBelegkennzeichen { get; set; }
    public string MdeBelegart { get; set; }
    public string Belegkennzeichen { get; set; }
    public string Belegart { get; set; }
    public int? VorgangID { get; set; }
    public string Empfaenger { get; set; }
    public DateTime? Belegdatum { get; set; }
    public string MdeErfasser { get; set; }
    public string Bearbeiter { get; set; }
    public string Kostenstelle { get; set; }
    public string Kostentraeger { get; set; }
    public short? Status { get; set; }
    public string StatusBearbeiter { get; set; }
    public DateTime? StatusDatum { get; set; }
    public string Referenznummer { get; set; }
    public int? ReferenzBelID { get; set; }

    public string ReferenzA0Empfaenger { get; set; }
    public int? ReferenzA1AdressNr { get; set; }
    public string A1Anrede { get; set; }
    public string A1Name1 { get; set; }
    public string A1Name2 { get; set; }
    public string A1Zusatz { get; set; }
    public string A1Strasse { get; set; }
    public string A1PLZ { get; set; }
    public string A1Ort { get; set; }
    public string A1Land { get; set; }
    public string Versandart { get; set; }
    public string Lieferbedingung { get; set; }
    public int? BelIdELBELOR { get; set; }
    public short IstSollBeleg { get; set; }
    [SqlIgnoreProperty] public bool IstSollBelegBool
    {
        // Only -1 reads as true, so any other stored value, including 1, reads as false.
        get { return IstSollBeleg == -1; }
        set
        {
            if (value)
            {
                IstSollBeleg = -1;
            }
            else
            {
                IstSollBeleg = 0;
            }
        }

    }
    public string MdeFehler { get; set; }
    public string Memo { get; set; }
    public string Transporteinheit { get; set; }
    public short IstVerarbeitet { get; set; }
    [SqlIgnoreProperty] public bool IstVerarbeitetBool
    {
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
    public string MdeWarnungen { get; set; }
    public short? IstBearbeitet { get; set; }
    [SqlIgnoreProperty]
    public bool? IstBearbeitetBool
    {
        // Unlike the other flag wrappers, a null column stays null in both directions instead of
        // turning into false.
        get { return IstBearbeitet.HasValue ? (bool?)(IstBearbeitet.Value == -1) : null; }
        set => IstBearbeitet = value.HasValue
            ? (short?)(value.Value ? (short)-1 : (short)0)
            : null;
    }
    public string EmpfaengerILN { get; set; }
    public string Bestellnummer { get; set; }
    public short TransporteinheitSchliessen { get; set; }
    [SqlIgnoreProperty]
    public bool TransporteinheitSchliessenBool
    {
        get { return TransporteinheitSchliessen == -1; }
        set
        {
            if (value)
            {
                TransporteinheitSchliessen = -1;
            }
            else
            {
                TransporteinheitSchliessen = 0;
            }
        }

    }
    public string InBearbeitung { get; set; }
    public DateTime? Liefertermin { get; set; }
    public string BelegnummerELBELOR { get; set; }
    public int? FaBelID { get; set; }
    public string Projektnummer { get; set; }
    public string ProjektMatchcode { get; set; }
    public DateTime? Endtermin { get; set; }
    public int? AnzahlPositionen { get; set; }
    public short IstSammelbeleg { get; set; }
    [SqlIgnoreProperty]
    public bool IstSammelbelegBool
    {
        get { return IstSammelbeleg == -1; }
        set
        {
            if (value)
            {
                IstSammelbeleg = -1;
            }
            else
            {
                IstSammelbeleg = 0;
            }
        }

    }

    public string ReferenzTyp { get; set; }
    public int? FarbeID { get; set; }
    public int? DefaultZiellagerplatzID { get; set; }
    public string Matchcode { get; set; }
    public byte[]? Unterschrift { get; set; }
    public string? UnterschriftFormat { get; set; }
    public short? Belegjahr { get; set; }
    public decimal? MdeErfassungDauer { get; set; }
    public DateTime? MdeErfassungBeginn { get; set; }
    public DateTime? MdeErfassungEnde { get; set; }
    public string? ReferenzMachineId { get; set; }
    public int? ReferenzSessionId { get; set; }
    public long? ReferenzMdeBelId { get; set; }
    public short? ZielbelegDrucken { get; set; }
    public int? LagerPlatzID { get; set; }
    public short SperrStatus { get; set; }
    public short ScanModus { get; set; }
    public string FarbeIdHex { get; set; }
    public string Standort { get; set; }
    public string Arbeitsplatz { get; set; }

    [SqlIgnoreProperty]
    public string MdeGeraeteVersion { get; set; }

    [SqlIgnoreProperty]
    [JsonIgnore]
    public bool SollBelegReferenced
    {
        get
        {
            // This is true only when all three Referenz fields are set and ReferenzMachineId is
            // not blank; SetSollBeleg fills all three.
            if (!string.IsNullOrWhiteSpace(ReferenzMachineId) && ReferenzSessionId != null)
            {
                return ReferenzMdeBelId != null;
            }
            return false;
        }
    }

    public MdeBeleg Clone()
    {
        // The copy is shallow: Ladungstraeger, Positionen, Bilder and Unterschrift stay shared
        // with the original, so changing a list in the clone also changes the original.
        return (MdeBeleg)MemberwiseClone();
    }
    [SqlIgnoreProperty]
    public List<MdeBelegLadungstraeger> Ladungstraeger { get; set; } = new();
    [SqlIgnoreProperty]
    public List<MdeBelegPosition> Positionen { get; set; } = new();
    [SqlIgnoreProperty]
    public List<MdeBelegeBilderItem> Bilder { get; set; } = new();

    [SqlIgnoreProperty]
    public IEnumerable<NextSollPositionItem> SollPositionenRouteSuggestion { get; set; }

    public IEnumerable<MdeBelegPosition> PositionenFlattern()
    {
        return Flattern(Positionen);
    }

    /// <summary>
    /// The walk is lazy and depth first: each position comes before its SubPositionen, recursively.
    /// Every enumeration walks the tree again.
    /// </summary>
    private IEnumerable<MdeBelegPosition> Flattern(IEnumerable<MdeBelegPosition> positions)
    {
        foreach (var p in positions)
        {
            yield return p;
            foreach (var c in Flattern(p.SubPositionen))
            {
                yield return c;
            }
        }
    }

    public void UpdateKeys()
    {
        foreach (var lt in Ladungstraeger)
        {
            lt.Mandant = Mandant;
            lt.MdeBelID = MdeBelID;
            lt.MachineID = MachineID;
            lt.SessionID = SessionID;
        }

        foreach (var btm in Bilder)
        {
            btm.Mandant = Mandant;
            btm.MdeBelID = MdeBelID;
            btm.MachineID = MachineID;
            btm.SessionID = SessionID;
        }

        var i = 0;
        var flat = PositionenFlattern();
        // Max reads the IDs as they are before any reassignment. For example, existing IDs 3 and 5
        // give j = 5, so the two positions become 6 and 7, with PosIndex 1 and 2 in depth-first
        // order.
        var j = flat.Any() ? flat.Max(p => p.MdeBelPosID) : 0;
        // The tree is walked a second time here. Each position gets a fresh ID above the old
        // maximum and a running PosIndex, so the new IDs never collide with the old ones.
        foreach (var p in flat)
        {
            i++;
            j++;

            p.Mandant = Mandant;
            p.MdeBelPosID = j;
            p.PosIndex = i;
            p.MdeBelID = MdeBelID;
            p.MachineID = MachineID;
            p.SessionID = SessionID;
            // This runs after the position's own keys and ID are set.
            p.UpdateKeys();

            foreach (var btm in p.Bilder)
            {
                btm.Mandant = Mandant;
                btm.SessionID = SessionID;
                btm.MachineID = MachineID;
                btm.MdeBelID = MdeBelID;
                // Position images take the newly assigned MdeBelPosID, so they must be updated
                // after the renumbering on the lines above.
                btm.MdeBelPosID = p.MdeBelPosID;
            }
        }
    }

    /// <summary>
    /// A null argument leaves the object unchanged. Otherwise the three Referenz key fields point
    /// at the passed MdeBeleg, which makes SollBelegReferenced true when its MachineID is not
    /// blank.
    /// </summary>
    public void SetSollBeleg(MdeBeleg sollBeleg)
    {
        if (sollBeleg is null)
        {
            return;
        }

        ReferenzSessionId = sollBeleg.SessionID;
        ReferenzMachineId = sollBeleg.MachineID;
        ReferenzMdeBelId = sollBeleg.MdeBelID;

        Referenznummer = sollBeleg.Referenznummer;
        ReferenzBelID = sollBeleg.ReferenzBelID;
        ReferenzTyp = sollBeleg.ReferenzTyp;

        FaBelID = sollBeleg.FaBelID;
        Liefertermin = sollBeleg.Liefertermin;
        Endtermin = sollBeleg.Endtermin;
        Empfaenger = sollBeleg.Empfaenger;
        EmpfaengerILN = sollBeleg.EmpfaengerILN;
        Matchcode = sollBeleg.Matchcode;
        UserDefinedFields = sollBeleg.UserDefinedFields.Clone();

        Belegart = sollBeleg.Belegart;
        Belegkennzeichen = sollBeleg.Belegkennzeichen;
        IstSammelbelegBool = sollBeleg.IstSammelbelegBool;
        VorgangID = sollBeleg.VorgangID;
        UserDefinedFields = sollBeleg.UserDefinedFields.Clone();
    }

    /// <summary>
    /// Only top-level Positionen are checked. A position counts as inside a picking block when a
    /// KommissionierungEnde follows it before any KommissionierungStart. For example, in [Start, A,
    /// End] A gives true, while in [A, Start, B, End] A gives false.
    /// </summary>
    public bool IsPositionInKommProcess(MdeBelegPosition belPos)
    {
        if (!Positionen.Contains(belPos)) return false;
        var currIndex = Positionen.IndexOf(belPos);

        // An End marker is never inside a block itself.
        if (belPos.PosType == MdePositionsType.KommissionierungEnde) return false;

        currIndex++;
        while (currIndex <= Positionen.Count - 1)
        {
            if (Positionen[currIndex].PosType == MdePositionsType.KommissionierungEnde) return true;
            if (Positionen[currIndex].PosType == MdePositionsType.KommissionierungStart) return false;
            currIndex++;
        }

        return false;
    }

    /// <summary>
    /// This uses the nested positions as well. IDs 2 and 7 give 8, and an empty list gives 1.
    /// </summary>
    public int GetNextBelPosId()
    {
        var p = PositionenFlattern();
        return p.Any() ? p.Max(p => p.MdeBelPosID) + 1 : 1;

    }

    /// <summary>
    /// Only the first Referenz and its first Palette are checked. Without them, only mdeBelPos
    /// itself is removed.
    /// </summary>
    public IEnumerable<MdeBelegPosition> DeletePosition(MdeBelegPosition mdeBelPos, PalInPalMode? palInPalMode)
    {
        var affectedPosns = new List<MdeBelegPosition>() { mdeBelPos };
        var posRef = mdeBelPos.Referenzen.FirstOrDefault();

        if (posRef is null) return DeletePositions(affectedPosns);

        var posRefItem = posRef.Paletten.FirstOrDefault();
        if (posRefItem is null) return DeletePositions(affectedPosns);

        // Related positions are pulled in only in the two Aufloesen modes, and only when the
        // position has a PaletteItem and was scanned with a shipping unit.
        var doHeaderSubAddtion = palInPalMode == PalInPalMode.Aufloesen || palInPalMode == PalInPalMode.Aufloesen1;

        if (mdeBelPos.PaletteItem is not null
                    && posRefItem.GescanntMitVersandeinheit != null
                    && doHeaderSubAddtion)
        {
            // Only top-level positions are compared, by the first Palette of their first Referenz.
            // A match needs the same GescanntMitVersandeinheit and the same GescanntMitBelegJahr.
            var affectedPosnsToRefDelete = Positionen
                .Where(p => p.Referenzen.Any() && p.Referenzen.First().Paletten.Any());
            foreach (var abp in affectedPosnsToRefDelete)
            {
                var abpRef = abp.Referenzen.First().Paletten.First();
                if (abpRef.GescanntMitVersandeinheit == posRefItem.GescanntMitVersandeinheit
                    && abpRef.GescanntMitBelegJahr == posRefItem.GescanntMitBelegJahr && abp != mdeBelPos)
                    affectedPosns.Add(abp);
            }
        }

        return DeletePositions(affectedPosns);
    }

    /// <summary>
    /// The list that is passed in is extended and returned, so the caller gets every removed
    /// position, including the cleaned-up markers.
    /// </summary>
    private IEnumerable<MdeBelegPosition> DeletePositions(List<MdeBelegPosition> affectedPosns)
    {
        foreach (var abp in affectedPosns)
        {
            Positionen.Remove(abp);
        }

        // The scan runs backward so that RemoveAt does not shift the entries still to be checked.
        // The End is removed first, then the Start at i - 1.
        for (var i = Positionen.Count - 1; i > 0; i--)
        {
            if (Positionen[i].PosType == MdePositionsType.KommissionierungEnde && Positionen[i - 1].PosType == MdePositionsType.KommissionierungStart)
            {
                // affektiert
                affectedPosns.Add(Positionen[i]);
                Positionen.RemoveAt(i);
                affectedPosns.Add(Positionen[i - 1]);
                Positionen.RemoveAt(i - 1);
                i--;
            }
        }

        return affectedPosns;
    }
}
