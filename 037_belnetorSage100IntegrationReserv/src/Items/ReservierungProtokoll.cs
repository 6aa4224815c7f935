/*
 * Change-log entry for a reservation. It inherits every reservation column and adds its own id,
 * the change date, user and type, and a deleted flag. The Mandant constructor stamps the mandant,
 * the current user name and the user-defined field set. CopyFrom then snapshots a reservation's
 * data and matching field values into the entry.
 */
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Linq;

namespace belnetor.Sage100.Integration.Reservierung.Items;

public class ReservierungProtokoll : Reservierung
{
    /// <summary>
    /// The log entry's own key. ReservierungsId, filled by CopyFrom, holds the logged reservation's
    /// id.
    /// </summary>
    [SqlColumnNameProperty("ID")]
    public int Id { get; set; }
    public DateTime? AenderungsDatum { get; set; }
    public string AenderungBenutzer { get; set; }
    public string AenderungsTyp { get; set; }
    public bool Geloescht { get; set; }

    /// <summary>
    /// The base parameterless constructor runs first, setting IstGeloescht to false and
    /// ErstelltDatum to now, before the change date is set.
    /// </summary>
    [Obsolete("Konstruktor ohne Initialisierung der Benutzerfelder")]
    public ReservierungProtokoll()
    {
        AenderungsDatum = DateTime.Now;
        Geloescht = false;
    }
    public ReservierungProtokoll(Mandant man) : this()
    {
        Mandant = man.Id;
        AenderungBenutzer = man.Benutzer.Name;
        CreateUserDefinedFields(man);
    }

    /// <summary>
    /// Overwrites every mapped reservation field, including ErstelltDatum. Timestamp and the log's
    /// own Id and change fields are left as they are.
    /// </summary>
    public void CopyFrom(Items.Reservierung reservierung)
    {
        Mandant = reservierung.Mandant;
        ReservierungsId = reservierung.ReservierungsId;
        Type = reservierung.Type;
        BelPosId = reservierung.BelPosId;
        BelPosStId = reservierung.BelPosStId;
        PlatzID = reservierung.PlatzID;
        VorPosId = reservierung.VorPosId;
        Artikelnummer = reservierung.Artikelnummer;
        AuspraegungId = reservierung.AuspraegungId;
        MengeLager = reservierung.MengeLager;
        MengeBasis = reservierung.MengeBasis;
        ReservierungWirkung = reservierung.ReservierungWirkung;
        BelId = reservierung.BelId;
        Ablaufdatum = reservierung.Ablaufdatum;
        ErstelltDatum = reservierung.ErstelltDatum;
        Charge = reservierung.Charge;
        Seriennummer = reservierung.Seriennummer;
        Versandeinheit = reservierung.Versandeinheit;
        Belegjahr = reservierung.Belegjahr;
        StId = reservierung.StId;
        IstGeloescht = reservierung.IstGeloescht;
        IstTemporaer = reservierung.IstTemporaer;
        ErfassungsKey = reservierung.ErfassungsKey;
        MdeBelId = reservierung.MdeBelId;
        MdeBelPosId = reservierung.MdeBelPosId;
        StatusDatum = reservierung.StatusDatum;
        StatusBenutzer = reservierung.StatusBenutzer;
        Liefertermin = reservierung.Liefertermin;

        // Runs only when both field sets are loaded. It copies only fields whose name exists in
        // this entry's set. A value that fails to assign is skipped and copying continues.
        if (reservierung.UserDefinedFields != null && UserDefinedFields != null)
        {
            foreach (var udf in reservierung.UserDefinedFields.Where(b => UserDefinedFields.Contains(b.Field)))
            {
                try
                {
                    UserDefinedFields[udf.Field].Value = udf.Value;
                }
                catch (Exception) { }
            }
        }
    }
}
