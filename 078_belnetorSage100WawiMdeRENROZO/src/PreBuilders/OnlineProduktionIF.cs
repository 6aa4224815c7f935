/*
 * Checks only that the builder handed to Process implements IMdeBuildEnginePaletten and otherwise
 * does nothing.
 */
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    /// <summary>
    /// Onlineproduktions-Steuerliste einlesen
    /// </summary>
    public class OnlineProduktionIF : IPreBuilder
    {

        /// <summary>
        /// Steuerliste bei Onlineproduktion einlesen.
        /// </summary>
        public void Process(MdeBuildBase mdeBuilder)
        {

            // Any other builder type stops the build with an ArgumentException whose text names
            // the missing interface.
            if (!(mdeBuilder is IMdeBuildEnginePaletten))
            {
                throw new System.ArgumentException(string.Format(belnetor.Sage100.Wawi.Mde.RENROZO.Properties.Resources.ErrorArgumentInterfaceNotImlemented, "IMdeBuildEnginePaletten"));
            }
        }
    }

}
