/*
 * Wraps a charge-analysis characteristic item with a per-instance parameter bag that is excluded
 * from SQL mapping, and converts between this type and two related item types by copying
 * properties through reflection. The constructors that take a Mandant chain through the
 * parameterless one, then load user-defined fields, and only then copy values from the source
 * item.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Integration.Data;
using belnetor.RENROZO.Chargen;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities
{
    public class AnalysenMerkmaleItem : belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem
    {
        private ParameterBag _bag;

        public AnalysenMerkmaleItem()
        {
            _bag = new ParameterBag();
        }

        /// <summary>
        /// Runs in order: this() creates the bag, this(man) loads user fields, then the base item's
        /// properties are copied onto this instance.
        /// </summary>
        public AnalysenMerkmaleItem(Mandant man, belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem baseItem)
            : this(man)
        {
            CopyValues(baseItem, this);
        }

        public AnalysenMerkmaleItem(Mandant man, belnetor.RENROZO.Chargen.AnalyseMerkmalItem baseItem)
            : this(man)
        {
            CopyValues(baseItem, this);
        }

        public AnalysenMerkmaleItem(Mandant man)
            : this()
        {
            InitUserFields(man);
        }

        [SqlIgnoreProperty()]
        public ParameterBag Bag
        {
            get
            {
                // The field is not readonly, so the getter recreates the bag if it has been set to
                // null.
                if (_bag == null)
                    _bag = new ParameterBag();

                return _bag;
            }
        }

        /// <summary>
        /// MemberwiseClone is shallow, so the clone shares the same ParameterBag and
        /// UserDefinedFields references as the original.
        /// </summary>
        public AnalysenMerkmaleItem Clone()
        {
            return (AnalysenMerkmaleItem)this.MemberwiseClone();
        }

        /// <summary>
        /// Builds a new AnalyseMerkmalItem and fills it from this instance by reflection.
        /// </summary>
        public AnalyseMerkmalItem ToAnalysenMerkmaleItem()
        {
            AnalyseMerkmalItem analyseMerkmalItem = new AnalyseMerkmalItem();
            CopyValues(this, analyseMerkmalItem);
            return analyseMerkmalItem;
        }

        public static void CopyValues(AnalysenMerkmaleItem source, AnalyseMerkmalItem dest)
        {
            ReflectionHelper.CopyProperties(source, dest);
        }

        public static void CopyValues(AnalyseMerkmalItem source, AnalysenMerkmaleItem dest)
        {
            ReflectionHelper.CopyProperties(source, dest);
        }

        public static void CopyValues(belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem source, AnalysenMerkmaleItem dest)
        {
            ReflectionHelper.CopyProperties(source, dest);
        }

        private void InitUserFields(Mandant man)
        {
            // Loads definitions for UserDefinedFieldsClassName using the mandant main device's
            // connection and transaction.
            UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), this.UserDefinedFieldsClassName);
        }
    }
}
