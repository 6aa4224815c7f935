/*
 * Availability row for one article, variant and charge. It holds stock, reservation totals,
 * location and shipping-unit lists, the reservations behind it (Verursacher) and user-defined
 * fields. Calculate derives the reservable stock from the stored totals. Clone gives each copy its
 * own field set and shipping-unit list. ReservierungenInfoList turns rows into Reservierung
 * entities, using Reserve as the quantity.
 */
using belnetor.Shared;          
using belnetor.Shared.Data;    
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;    
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;

namespace belnetor.Sage100.Integration.Reservierung.Items;

public class ReservierungInfo : UserDefinedFieldEntityBase
{
    public override string UserDefinedFieldsClassName => "abaReservierung";

    [SqlIgnoreProperty]
    public string UserDefinedFieldsTableName => "abaReservierungen";

    /// <summary>
    /// Cast to DispositionsTyp when rows are converted to Reservierung entities.
    /// </summary>
    public int PosType { get; internal set; }
    public string Artikelnummer { get; set; }
    public int AuspraegungId { get; set; }
    public string Charge { get; set; }
    public string ChargeStatus { get; set; }
    public int ReservierungsId { get; set; }
    public DateTime? Verfallsdatum { get; set; }
    public string ErfassungsKey { get; set; }
    public bool IstTemporaer { get; set; }
    [SqlIgnoreProperty]
    public string Seriennummer { get; set; }
    public decimal Bestand { get; set; }
    public decimal ReservableBestand { get; set; }
    public decimal Reserved { get; set; }
    public decimal BestandNichtFreigegeben { get; set; }
    public decimal ReservationUsed { get; set; }
    public decimal VorPosReserved { get; set; }
    public decimal VorPosReservationUsed { get; set; }
    public decimal VorPosMengeOffen { get; set; }
    /// <summary>
    /// Quantity to reserve in base units. It becomes MengeBasis when converted, and a non-zero
    /// value keeps the row in FilterReserved.
    /// </summary>
    public decimal Reserve { get; set; }
    public int MengeNks { get; set; }
    public DateTime? Expires { get; set; }
    public int PlatzID { get; set; }
    public string Kurzbezeichnung { get; set; }
    public string LagerMengeneinheit { get; set; }
    public List<int> LagerplaetzeIds { get; internal set; } = new List<int>();
    public LagerPositionCollection Lagerplaetze { get; internal set; } = new LagerPositionCollection();
    public string LagerplaetzeBezeichnung { get; set; }
    public bool ChargeProduced { get; set; }
    public int Color { get; set; }
    public Farbnummern ColorNumber { get; set; }
    public DateTime SollEndTermin { get; set; }
    public long? Versandeinheit { get; set; }
    public List<long> Versandeinheiten { get; internal set; } = new List<long>();
    public int? Belegjahr { get; set; }
    public int? StId { get; set; }
    public bool IstDirty { get; set; }
    public long? MdeBelId { get; set; }
    public int? MdeBelPosId { get; set; }
    /// <summary>
    /// Excluded from SQL mapping, so it is filled separately from the row query.
    /// </summary>
    [SqlIgnoreProperty]
    public List<ReservierungInfoVerursacher> Verursacher { get; set; } = new List<ReservierungInfoVerursacher>();

    /// <summary>
    /// UserDefinedFields and Versandeinheiten get fresh copies. LagerplaetzeIds, Lagerplaetze and
    /// Verursacher stay shared with the original through MemberwiseClone.
    /// </summary>
    public ReservierungInfo Clone()
    {
        ReservierungInfo info = (ReservierungInfo)MemberwiseClone();
        info.UserDefinedFields = UserDefinedFields.Clone();
        info.Versandeinheiten = new List<long>(Versandeinheiten);
        return info;
    }

    /// <summary>
    /// Reserved quantity lowers the reservable stock and ReservationUsed adds it back, floored at
    /// 0. For example, 100 - 30 + 10 = 80, while 10 - 30 + 5 = -15 becomes 0.
    /// </summary>
    public void Calculate()
    {
        ReservableBestand = Bestand - Reserved + ReservationUsed;
        if (ReservableBestand < 0) ReservableBestand = 0;
    }

    /// <summary>
    /// Variant and charge are appended only when set, for example "Artikelnummer: 'A1' Variante 3,
    /// Charge 'C7'".
    /// </summary>
    public string CaptionString()
    {
        string returnString = "Artikelnummer: '" + Artikelnummer + "'";
        if (AuspraegungId > 0) returnString += $" Variante {AuspraegungId}";
        if (!string.IsNullOrWhiteSpace(Charge)) returnString += ", Charge '" + Charge + "'";

        return returnString;
    }
}
