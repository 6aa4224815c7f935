using System.Linq;
using belnetor.Sage100.Integration.Pps;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Mde.Helpers
{
    /// <summary>
    /// Marks a production order to be ended by FaBelegManager.BeendenReactivated after the feedback is booked, as the
    /// order's FaBeendenModus asks: always, or once its actual quantity reaches the target quantity.
    /// </summary>
    public static class PpsHelper
    {
        public static void PrepareFaBeenden(Mandant man, FaBelegManager faBelegManager, int? faBelId, FaBeendenMode modus, bool mitUnterbaugruppen)
        {
            if (faBelId.GetValueOrDefault() <= 0) return;
            if (modus != FaBeendenMode.ImmerBeenden && modus != FaBeendenMode.ImmerBeendenBackCompability &&
                modus != FaBeendenMode.BeendenFaIstmengeGroesserGleichFaSollmenge && modus != FaBeendenMode.BeendenFaIstmengeGroesserGleichFaSollmengeInklFaPosCheck) return;
            var fa = faBelegManager.GetFaBeleg(man, faBelId.Value, mitUnterbaugruppen);
            if (fa == null || fa.IstBeendet || faBelegManager.ReactivatedFaBelegeIds.Contains(fa.BelegHandle)) return;
            if ((modus == FaBeendenMode.BeendenFaIstmengeGroesserGleichFaSollmenge || modus == FaBeendenMode.BeendenFaIstmengeGroesserGleichFaSollmengeInklFaPosCheck)
                && fa.IstMenge < fa.Sollmenge) return;
            faBelegManager.ReactivatedFaBelegeIds.Add(fa.BelegHandle);
        }
    }
}
