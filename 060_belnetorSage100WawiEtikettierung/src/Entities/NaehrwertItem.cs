/*
 * Defines one master entry for a nutrition value, with parent reference, unit, sort position and
 * daily requirement. It also carries the same formatting, mandatory and print flags used at
 * article level.
 */
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    public class NaehrwertItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => null;

        public short Mandant { get; set; }
        public int Id { get; set; }
        /// <summary>
        /// ParentId is non-nullable, so every item carries some parent value, and the class itself
        /// builds no tree.
        /// </summary>
        public int ParentId { get; set; }
        public string Bezeichnung { get; set; }
        public string Mengeneinheit { get; set; }
        public int Nks { get; set; }
        public int SortierIndex { get; set; }
        public decimal Tagesbedarf { get; set; }
        public bool IstFettSchrift { get; set; }
        public bool IstKursivSchrift { get; set; }
        public bool IstPflichtfeld { get; set; }
        public bool IstDruck { get; set; }
        public string WertOperator { get; set; }
    }
}
