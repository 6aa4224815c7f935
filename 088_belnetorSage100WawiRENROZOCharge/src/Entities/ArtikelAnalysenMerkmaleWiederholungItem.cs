/*
 * Extends the shared repetition item with a ParameterBag, built empty or from a base item, with a
 * shallow clone.
 */
using belnetor.RENROZO.ChargenAnalysen.Entities;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using Renlarex.OfficeLine.Shared;


namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities
{

    public class ArtikelAnalysenMerkmaleWiederholungItem : belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleWiederholungItem
    {
        private ParameterBag _bag;

        public ArtikelAnalysenMerkmaleWiederholungItem()
        {
            _bag = new ParameterBag();
        }

        /// <summary>
        /// Chaining to this() creates the bag before the base item's properties are copied in.
        /// </summary>
        public ArtikelAnalysenMerkmaleWiederholungItem(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleWiederholungItem baseItem) : this()
        {
            ReflectionHelper.CopyProperties(baseItem, this);
        }

        [SqlIgnoreProperty]
        public ParameterBag Bag
        {
            // Recreates a null bag on access, so callers never get null.
            get => _bag ?? (_bag = new ParameterBag());
        }

        public new ArtikelAnalysenMerkmaleWiederholungItem Clone()
        {
            // MemberwiseClone is shallow, so the clone shares the original's ParameterBag.
            var item = (ArtikelAnalysenMerkmaleWiederholungItem)base.MemberwiseClone();
            return item;
        }
    }
}
