/*
 * Extends the FreigabeCommandItem of the parent namespace with a Charge. The base class is named
 * in full because inside belnetor.RENROZO.Chargen the short name refers to this class itself.
 */
using System.Diagnostics.CodeAnalysis;

namespace belnetor.RENROZO.Chargen
{
    [SuppressMessage("StyleCopPlus.StyleCopPlusRules", "SP0026:Remove unnecessary documentation header", Justification = "Generated")]
    [SuppressMessage("StyleCopPlus.StyleCopPlusRules", "SP1129:Previously StyleCop0020 DO use object or collection initializers when possible.", Justification = "Generated")]
    [SuppressMessage("StyleCopPlus.StyleCopPlusRules", "SP1210:The using directives should be ordered alphabetically by the namespaces.", Justification = "Generated")]
    [SuppressMessage("StyleCopPlus.StyleCopPlusRules", "SP1637:File header copyright text should not be blank. Generics are fine", Justification = "Generated")]
    public class FreigabeCommandItem : belnetor.RENROZO.FreigabeCommandItem { public string Charge { get; set; } }
}
