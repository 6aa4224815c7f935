/*
 * Reservation entity stored in abaReservierungen, with user-defined fields of class
 * abaReservierung. The Mandant constructor stamps the mandant id and loads the field set through
 * the main device's connection and transaction. ToMengePositionItem turns a reservation into a
 * quantity item. ReplaceCharge moves quantity from a copy of this reservation onto a reservation
 * for another charge. RefreshMengeLager converts the base quantity into the stock unit.
 */
using belnetor.Sage100.Integration.Data;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using FromSage = belnetor.Shared.FromSage;

namespace belnetor.Sage100.Integration.Reservierung.Items;

public class Reservierung : UserDefinedFieldEntityBase
{
    public override string UserDefinedFieldsClassName => "abaReservierung";

    /// <summary>
    /// Excluded from SQL mapping, so it is never written as a column.
    /// </summary>
    [SqlIgnoreProperty]
    public string UserDefinedFieldsTableName => "abaReservierungen";

    [SqlColumnNameProperty("ReservierungsID")]
    public int ReservierungsId { get; set; }
    public short Mandant { get; set; }
    public DispositionsTyp? Type { get; set; }
    [SqlColumnNameProperty("BelID")]
    public int? BelId { get; set; }
    [SqlColumnNameProperty("BelPosID")]
    public int? BelPosId { get; set; }
    [SqlColumnNameProperty("BelPosStID")]
    public int? BelPosStId { get; set; }
    public int? PlatzID { get; set; }
    [SqlColumnNameProperty("VorPosID")]
    public int? VorPosId { get; set; }
    public string Artikelnummer { get; set; }
    [SqlColumnNameProperty("AuspraegungID")]
    public int? AuspraegungId { get; set; }
    public decimal? MengeLager { get; set; }
    public decimal? MengeBasis { get; set; }
    public ReservierungWirkung? ReservierungWirkung { get; set; }
    public DateTime? Ablaufdatum { get; set; }
    public string Charge { get; set; }
    /// <summary>
    /// Not mapped to a column, so the serial number does not survive a save and reload through this
    /// entity.
    /// </summary>
    [SqlIgnoreProperty]
    public string Seriennummer { get; set; }
    public long? Versandeinheit { get; set; }
    public short? Belegjahr { get; set; }
    public int? StId { get; set; }
    public bool IstGeloescht { get; set; }
    public bool IstTemporaer { get; set; }
    [SqlColumnNameProperty("ErfassungsKey")]
    public string ErfassungsKey { get; set; }
    [SqlColumnNameProperty("MdeBelID")]
    public long? MdeBelId { get; set; }
    [SqlColumnNameProperty("MdeBelPosID")]
    public int? MdeBelPosId { get; set; }
    public DateTime? ErstelltDatum { get; set; }
    public DateTime? StatusDatum { get; set; }
    public string StatusBenutzer { get; set; }
    public byte[] Timestamp { get; set; }
    public DateTime? Liefertermin { get; set; }
    /// <summary>
    /// Leaves UserDefinedFields unset and Mandant at 0. The Mandant constructor chains here so
    /// these defaults are set before the mandant data.
    /// </summary>
    [Obsolete("Konstruktor ohne Initialisierung der Benutzerfelder")]
    public Reservierung()
    {
        IstGeloescht = false;
        ErstelltDatum = DateTime.Now;
    }
    public Reservierung(Mandant man) : this()
    {
        Mandant = man.Id;
        CreateUserDefinedFields(man);
    }

    /// <summary>
    /// Replaces any existing field set. It runs inside the main device's current transaction.
    /// </summary>
    public void CreateUserDefinedFields(Mandant man)
    {
        UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), UserDefinedFieldsClassName);
    }
    /// <summary>
    /// MemberwiseClone is shallow, so reference members such as UserDefinedFields and Timestamp are
    /// shared with the original. resetId sets the id to 0 so the copy carries no id of the
    /// original.
    /// </summary>
    public Reservierung Clone(bool resetId=false)
    {
        Reservierung r = (Reservierung)MemberwiseClone();
        if (resetId) r.ReservierungsId = 0;
        return r;
    }
    /// <summary>
    /// A null base quantity counts as 0. A non-blank charge adds one charge entry covering the
    /// whole base quantity.
    /// </summary>
    public MengePositionItem ToMengePositionItem()
    {
        MengePositionItem pos = new MengePositionItem()
        {
            MengeBasis = MengeBasis.GetValueOrDefault()
        };

        if (!string.IsNullOrWhiteSpace(Charge))
            pos.Chargen.Add(new ChargePositionItem()
            {
                Charge = Charge,
                Menge = MengeBasis.GetValueOrDefault()
            });
        return pos;
    }
    /// <summary>
    /// Works on a copy of this reservation, so this instance keeps its quantities. The caller's
    /// charge object can be changed. Returns two items: the reduced copy and the reservation for
    /// the new charge, which is either a new clone with id 0 or an existing matching reservation
    /// with the moved quantity added.
    /// </summary>
    public List<Reservierung> ReplaceCharge(ChargePositionItem charge, Mandant man)
    {
        // Cloned without resetting the id, so the first returned item still refers to this
        // reservation's record.
        var res = this.Clone();
        // Matches only active reservations (ReservierungWirkung 1, not deleted, not temporary) on
        // the same mandant, document, position and process position with the new charge. The "is
        // null and @x is null" terms let null keys match null columns.
        string sqlReplace = "SELECT * FROM abaReservierungen where Mandant =@Mandant and (BelPosID = @BelPosId or (BelPosID is null and @BelPosId is null)) and (BelID =@BelId or (BelID is null and @BelId is null)) and (VorPosID = @VorPosId or (VorPosID is null and @VorPosId is null)) and Charge = @Charge and ReservierungWirkung = 1 and IstGeloescht = 0 and IstTemporaer =0";
        var param = new { Mandant = man.Id, res.BelPosId, res.BelId, res.VorPosId, charge.Charge };
        var resRepl = man.MainDevice.QueryFirstOrDefault<Reservierung>(sqlReplace, param);

        // If MengeBasis is null, the comparison is false and the else branch runs. The lifted
        // subtraction then leaves the copy's quantity null.
        if (MengeBasis <= charge.Menge)
        {
            // Clamps the caller's charge so no more than is reserved moves. For example, with 5
            // reserved and a charge of 8, charge.Menge becomes 5, the copy ends at 0 and the
            // charge reservation gets 5.
            if (charge.Menge > MengeBasis) charge.Menge = MengeBasis.Value;

            if (resRepl == null)
            {
                // MengeLager is set equal to MengeBasis here, not converted through a
                // MengenCalculator.
                resRepl = res.Clone(true);
                resRepl.Charge = charge.Charge;
                resRepl.MengeBasis = charge.Menge;
                resRepl.MengeLager = resRepl.MengeBasis;
            }
            else
            {
                resRepl.Charge = charge.Charge;
                resRepl.MengeBasis += charge.Menge;
                resRepl.MengeLager = resRepl.MengeBasis;
            }
            res.MengeBasis -= charge.Menge;
            res.MengeLager = res.MengeBasis;
            return [res, resRepl];
        }
        else
        {
            // Charge smaller than the reservation. For example, with 10 reserved and a charge of
            // 4, the copy keeps 6 and the charge reservation gets 4, or has 4 added to its
            // existing quantity.
            if (resRepl == null)
            {
                resRepl = res.Clone(true);
                resRepl.Charge = charge.Charge;
                resRepl.MengeBasis = charge.Menge;
                resRepl.MengeLager = resRepl.MengeBasis;
            }
            else
            {
                resRepl.Charge = charge.Charge;
                resRepl.MengeBasis += charge.Menge;
                resRepl.MengeLager = resRepl.MengeBasis;
            }
            res.MengeBasis -= charge.Menge;
            res.MengeLager = res.MengeBasis;
            return [res, resRepl];
        }
    }
    /// <summary>
    /// A null base quantity is converted as 0.
    /// </summary>
    public void RefreshMengeLager(MengenCalculator calc)
    {
        MengeLager = calc.GetMenge(MengeBasis.GetValueOrDefault(), FromSage.ArtikelMengenart.Lager);
    }
}
