/*
 * Data holder for one reservation behind a ReservierungInfo row. It carries document keys,
 * quantities in base and stock units with their decimal places, dates, status user, and document,
 * customer and unit labels. Lists of it sit in ReservierungInfo.Verursacher, which is excluded
 * from SQL mapping.
 */
using System;

namespace belnetor.Sage100.Integration.Reservierung.Items;

public class ReservierungInfoVerursacher
{
    public int ReservierungsID { get; set; }
    public int Type { get; set; }
    public int BelID { get; set; }
    public int BelPosID { get; set; }
    public int BelPosStID { get; set; }
    public int VorPosID { get; set; }
    public decimal MengeLager { get; set; }
    public decimal MengeBasis { get; set; }
    public DateTime ErstelltDatum { get; set; }
    public DateTime AblaufDatum { get; set; }
    public DateTime StatusDatum { get; set; }
    public string StatusBenutzer { get; set; }
    public int MengeBasisNks { get; set; }
    public int MengeLagerNks { get; set; }
    public string Belegjahr { get; set; }
    public string Belegnummer { get; set; }
    public string Kunde { get; set; }
    public string KundeMatchcode { get; set; }
    public string Position { get; set; }
    public string Belegart { get; set; }
    public string Basismengeneinheit { get; set; }
    public string Lagermengeneinheit { get; set; }
}
