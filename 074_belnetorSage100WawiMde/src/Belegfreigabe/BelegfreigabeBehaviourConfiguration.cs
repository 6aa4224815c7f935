/*
 * Builds the release behaviour configuration for one MDE document type. Both parameterised
 * constructors end in CreateBehaviourConfiguration(Mandant, MdeBelegart). The string variants
 * first load the document type by its identifier, using the main device's real connection and
 * transaction. The method then sets inherited flags from a client property and the type's EK/VK
 * flags. Last, it runs the GARRITIX hook belnetorMdeBelegfreigabeAfterCreateBehaviourConfiguration
 * with a context holding this object and the type. Any exception is logged and rethrown.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Mde;

namespace belnetor.Sage100.Wawi.Mde.Belegfreigabe
{
    public class BelegfreigabeBehaviourConfiguration : belnetor.Mde.Belegfreigabe.BelegfreigabeBehaviourConfiguration
    {
        #region Konstruktoren

        /// <summary>
        /// Leaves every flag at its inherited default; the other constructors chain through it
        /// before applying the document type.
        /// </summary>
        public BelegfreigabeBehaviourConfiguration()
        {

        }

        /// <summary>
        /// Der Konstruktor für externe Steuerungen, ist public, damit diese ihn aufrufen können.
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="mdeBelegKennzeichen"></param>
        public BelegfreigabeBehaviourConfiguration(Mandant mandant, string mdeBelegKennzeichen) : this()
        {
            MdeBelegart belegart = MdeBelegartData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mdeBelegKennzeichen, true, "abaMdeBelegarten");
            CreateBehaviourConfiguration(mandant, belegart);
        }

        public BelegfreigabeBehaviourConfiguration(Mandant mandant, MdeBelegart mdeBelegart) : this()
        {
            CreateBehaviourConfiguration(mandant, mdeBelegart);
        }

        #endregion

        #region Initialisierung BehaviourConfiguration
        /// <summary>
        /// Lets a caller that built the object with the parameterless constructor load the document
        /// type by identifier afterwards, exactly as the string constructor does.
        /// </summary>
        public void CreateBehaviourConfiguration(Mandant mandant, string mdeBelegKennzeichen)
        {
            MdeBelegart belegart = MdeBelegartData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mdeBelegKennzeichen, true, "abaMdeBelegarten");
            CreateBehaviourConfiguration(mandant, belegart);
        }

        /// <summary>
        /// Setzt die Werte der Belegfreigabe-Konfiguration anhand der MDE-Belegart.
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="mdeBelegart"></param>
        public void CreateBehaviourConfiguration(Mandant mandant, MdeBelegart mdeBelegart)
        {
            try
            {
                // The stock reservation check is switched off only when property 250200452
                // converts to false; otherwise the flag keeps its current value and is not reset.
                if (!ConversionHelper.ToBoolean(mandant.PropertyManager.GetValue(250200452) /*"ChargeAnlegen"*/))
                {
                    KeinePruefungLagerbestandReservierungen = true;
                }
                // This is true when the type is EK, VK or IstVersandVK. Only the EK and VK checks
                // below set the flag, so a shipping type that is neither EK nor VK changes
                // nothing.
                if (
                    !(!mdeBelegart.IstEKBeleg &&
                      !mdeBelegart.IstVKBeleg) ||
                     mdeBelegart.IstVersandVK
                    )
                {
                    if (mdeBelegart.IstEKBeleg) VorhandeneFreigabenAusSollbelegenEntfernenWithoutMessage = true;
                    if (mdeBelegart.IstVKBeleg) VorhandeneFreigabenAusSollbelegenEntfernenWithoutMessage = true;
                }
                // The hook runs after all flags are set, so hook code sees the computed values and
                // can override them.
                GARRITIX.GarritixContextMdeBelegfreigabeBehaviourConfiguration garritixContextMdeBelegfreigabeBehaviourConfiguration =
                    new GARRITIX.GarritixContextMdeBelegfreigabeBehaviourConfiguration(this, mdeBelegart);
                mandant.ExecuteGARRITIX(GARRITIX.DefinitionList.GetDefinitionName(GARRITIX.MdeGarritixListId.belnetorMdeBelegfreigabeAfterCreateBehaviourConfiguration), garritixContextMdeBelegfreigabeBehaviourConfiguration);

            }
            catch (System.Exception ex)
            {
                TraceLog.LogException(ex);
                // A bare throw keeps the original stack trace after logging.
                throw;
            }
        }
        #endregion
    }
}
