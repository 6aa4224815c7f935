using System;
using Renlarex.OfficeLine.Engine;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Properties;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using Renlarex.Core.Tools;
using ConversionHelper = Renlarex.Core.Tools.ConversionHelper;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    /// <summary>
    /// Erstellt eine PalettenManager in EigNr3001 Builder und übergibt Ihn dem MdeBuilder
    /// </summary>
    public class PalettenManagerInitializer : IPreBuilder
    {
        /// <summary>
        /// Erzeuge geeignete BehaviorConfig je nach Belegart
        /// </summary>
        /// <param name="man">Mandantenobjekt</param>
        /// <param name="mdeBelegKennzeichen">Mde-Kennzeichen als Key</param>
        /// <param name="zielBelegkennzeichen">Belegkennzeichen</param>
        /// <returns>Konfigerationsobjekt</returns>
        private BehaviorConfig GetBehaviorConfig(Mandant man, String mdeBelegKennzeichen, string zielBelegkennzeichen=null)
        {
            // Stays an empty config when the document type matches none of the kinds below.
            BehaviorConfig BehaviorConfig = new BehaviorConfig();

            //suche belegart anhand übergebenen mde-kennzeichens
            MdeBelegart mdeBelArt = belnetor.Mde.MdeBelegartData.Get(man.MainDevice.RealConnection(), 
                man.MainDevice.RealTransaction(),
                mdeBelegKennzeichen, true, "abaMdeBelegarten");

            //prüfe zielbelegkennzeichen auf vorhandensein ->
            //vorhanden:    Verwende hierfür behavior config basierend auf wawi-behavior angegebene (z.b. standard, kein split, nachfüllen, etc.)
            //nicht vorh.:  verwende behavior config basierend auf Mde-Behavior, welche im Mde hinterlegt ist
            string belegKennzeichen = zielBelegkennzeichen ?? mdeBelArt.StandardBelegartKennzeichen;


            //erzeuge BehaviorConfigs, die für die gegebene mde-Belegart "passen"
            if (mdeBelArt.IstEKBeleg)
                BehaviorConfig = BehaviorConfigData.GetEK(man, belegKennzeichen);

            else if (mdeBelArt.IstVKBeleg) //Auslagern
                BehaviorConfig = BehaviorConfigData.GetVK(man, belegKennzeichen);

            else if (mdeBelArt.IstLagerbewegung || mdeBelArt.IstLagerumbuchung) //Lagerbewegung/Umbuchung
                BehaviorConfig = BehaviorConfigData.GetLager(man, belegKennzeichen);

            else if (mdeBelArt.IstKommissionierung)
                BehaviorConfig = BehaviorConfigData.GetKomm(man);

            else if (mdeBelArt.IstPPS)
                BehaviorConfig = BehaviorConfigData.GetPpsRm(man, belegKennzeichen);

            //wurde Palettenbestandscheck gesetzt? (auf 'ignorieren' o. 'warnen' hat es keinen einfluss, da warnungen derzeit nicht implementiert)
            BehaviorConfig.PalettePruefBestand = (PalettenBestandCheck)mdeBelArt.PruefPalInBest.GetValueOrDefault();
            // Every value except AbbruchWennKeinerDa and NichtPruefen ends up as
            // IgnoriereUnterschreitung.
            if (BehaviorConfig.PalettePruefBestand != PalettenBestandCheck.AbbruchWennKeinerDa && BehaviorConfig.PalettePruefBestand != PalettenBestandCheck.NichtPruefen)
                BehaviorConfig.PalettePruefBestand = PalettenBestandCheck.IgnoriereUnterschreitung;

            // Reset here and set from the command parameter in Process after the manager is built.
            BehaviorConfig.ForceSplitFullPalette = false;
            //Mde-Belegart: splittung erlauben?
            BehaviorConfig.WithSplit = mdeBelArt.MitPalettenSplit.GetValueOrDefault();

            BehaviorConfig.PalettenLagerplatzAktualizieren = mdeBelArt.IstPalettenLagerplatzAktualisieren;
            BehaviorConfig.FreigabeStatusZulaessigModus = mdeBelArt.FreigabeStatusZulaessigModus;
            BehaviorConfig.IstVerteiltePalettenZusammenfassen = mdeBelArt.IstVerteiltePalettenZusammenfassen;

            BehaviorConfig.IgnoreWarnungen = false; //Autoverarbeiten
            // Empty child pallets are kept for inventory documents and removed for all other
            // types.
            BehaviorConfig.RemoveEmptyChildPaletten = !mdeBelArt.IstInventur;


            return BehaviorConfig;
        }

        /// <summary>
        /// Creates the PalettenManager that the other pallet pre-builders use, so it has to run
        /// before them.
        /// </summary>
        public void Process(MdeBuildBase mdeBuilder)
        {
            IMdeBuildEnginePaletten mdeEngine = mdeBuilder as IMdeBuildEnginePaletten;   
            if(mdeEngine == null)
                throw new ArgumentException(string.Format(Resources.ErrorArgumentInterfaceNotImlemented, "IMdeBuildEnginePaletten"));

            // The target document code, when set, takes precedence over the default code of the
            // device document type.
            BehaviorConfig palMgr_config = GetBehaviorConfig(mdeBuilder.Mandant, mdeBuilder.VorbereiteterBeleg.MdeBelegkennzeichen, mdeBuilder.VorbereiteterBeleg.Belegkennzeichen);

            if (mdeBuilder.Autoverarbeiten) palMgr_config.IgnoreWarnungen = false; //Warnungen sind im Dialog immer ignoriert

            // The manager takes the employee, the device document code, MdeBelID and MachineID so
            // its tracking events are tied to this device document.
            mdeEngine.PalettenManager = new PalettenManager(mdeBuilder.Mandant,
                                        palMgr_config,
                                        mdeBuilder.VorbereiteterBeleg.GetMitarbeiterNummer(mdeBuilder.Mandant),
                                        TrackingEventType.MDE,
                                        mdeBuilder.VorbereiteterBeleg.MdeBelegkennzeichen,
                                        mdeBuilder.VorbereiteterBeleg.MdeBelID,
                                        mdeBuilder.VorbereiteterBeleg.MachineID);

            //MdeBelege wie Kommissionieren & PNMS enthalten KEIN Belegkennzeichen, welches auf IMC-Fakturabelegart verweist
            //deshalb muss ForceSplitFullPalette aus Mde-Belegart-Param.-Liste für IMC-Belegart angewendet werden.
            mdeEngine.PalettenManager.BehaviorConfig.ForceSplitFullPalette = ConversionHelper.ToBoolean(Expression.GetParameter(mdeBuilder.MdeBelegart.Command.ToLower(), "ForceSplitFullPalette".ToLower()));
        }
    }
}
