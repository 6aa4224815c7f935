/*
 * Flattens pallet position references into rows of Versandeinheit, Belegjahr, StId, base quantity
 * and optional Charge. A reference with Chargen gives one row per Charge, and a reference without
 * Chargen gives a single row, so the result can be longer than the input.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO.Paletten;



namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;

internal class PalReferenceFlat
{
    public long Versandeinheit { get; set; }
    public short BelegJahr { get; set; }
    public int StId { get;  set; }
    public decimal MengeBasis { get; set; }
    public string Charge { get; set; }

    public static List<PalReferenceFlat> FromPalPosReferenceItemCollection(PalPosReferenceItemCollection palPosRefs)
    {
        var result = new List<PalReferenceFlat>();

        foreach (var palPosRef in palPosRefs)
        {
            // Each Charge becomes its own row with that Charge's Menge. For example, two Chargen
            // of 5 and 3 give rows with MengeBasis 5 and 3 instead of the reference's total.
            if (palPosRef.Chargen.Any())
            {
                foreach (var charge in palPosRef.Chargen)
                {
                    result.Add(new PalReferenceFlat
                    {
                        Versandeinheit = palPosRef.Versandeinheit,
                        BelegJahr = palPosRef.Belegjahr,
                        StId = palPosRef.StID,
                        Charge = charge.Charge,
                        MengeBasis = charge.Menge
                    });
                }
            }
            else
            {
                // Without Chargen, Charge stays null and the reference's own MengeBasis is used.
                result.Add(new PalReferenceFlat
                {
                    Versandeinheit = palPosRef.Versandeinheit,
                    BelegJahr = palPosRef.Belegjahr,
                    StId = palPosRef.StID,
                    MengeBasis = palPosRef.MengeBasis
                });
            }
        }

        return result;
    }


}
