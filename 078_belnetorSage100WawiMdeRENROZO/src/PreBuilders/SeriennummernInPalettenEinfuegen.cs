/*
 * Pallet pre-build step that the factory adds for document types with
 * IstSeriennummernInPalettenEinfuegen set; it accepts only pallet build engines and throws
 * ArgumentException for any other builder.
 */
using System;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Properties;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    public class SeriennummernInPalettenEinfuegen : IPreBuilder
    {
        public void Process(MdeBuildBase mdeBuilder)
        {
            if (mdeBuilder is not IMdeBuildEnginePaletten)
                throw new ArgumentException(string.Format(Resources.ErrorArgumentInterfaceNotImlemented, nameof(IMdeBuildEnginePaletten)));

            throw new NotSupportedException(nameof(SeriennummernInPalettenEinfuegen));
        }
    }
}
