/*
 * Adds approval-settings positions to a settings object and defines the position type the manager
 * creates. A position gets a fresh ParameterBag on construction, can be built from a base item by
 * copying its properties, and can be cloned shallowly.
 */
using belnetor.Mde.Grundlagen;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.Mde.Grundlagen
{
    public class GrundlagenBelegfreigabeManagerSollbelegPositionen : GrundlagenBelegfreigabeManagerBase
    {
        /// <summary>
        /// Initialisiert eine neue Instanz der <see cref="GrundlagenBelegfreigabeManagerSollbelegPositionen"/> mit dem angegebenen Mandanten
        /// </summary>
        /// <param name="man">Mandant</param>
        public GrundlagenBelegfreigabeManagerSollbelegPositionen(Mandant man, ApplicationContext appContext) : base(man, appContext) { }

        /// <summary>
        /// Initialisiert eine neue Instanz der <see cref="GrundlagenBelegfreigabeManagerSollbelegPositionen"/> mit dem angegebenen ManagerBase
        /// </summary>
        /// <param name="managerBase">ManagerBase</param>
        public GrundlagenBelegfreigabeManagerSollbelegPositionen(GrundlagenBelegfreigabeManagerBase managerBase) : base(managerBase.Mandant, managerBase.AppContext) { }

        /// <summary>
        /// Hinzufügen in Position Liste
        /// </summary>
        /// <param name="grundlagen">GrundlagenBelegfreigabe</param>
        /// <returns>MdeBelegartenFreigabeEinstellungenPosition</returns>
        public MdeBelegartenFreigabeEinstellungenPosition AddItem(GrundlagenBelegfreigabe grundlagen)
        {
            // The same instance is both added to the list and returned, so fields the caller sets
            // afterwards show up in the collection.
            var item = new MdeBelegartenFreigabeEinstellungenPosition();
            grundlagen.MdeBelegartenSollbelegPositionen.Add(item);
            return item;

        }
    }

    public class MdeBelegartenFreigabeEinstellungenPosition : belnetor.Mde.Grundlagen.MdeBelegartenFreigabeEinstellungenPositionenItem
    {
        public MdeBelegartenFreigabeEinstellungenPosition()
        {
            Bag = new ParameterBag();
        }
        /// <summary>
        /// this() runs first, so Bag is set before the properties and any load values are copied
        /// from baseItem.
        /// </summary>
        public MdeBelegartenFreigabeEinstellungenPosition(belnetor.Mde.Grundlagen.MdeBelegartenFreigabeEinstellungenPositionenItem baseItem) : this()
        {
            belnetor.Shared.Tools.ReflectionHelper.CopyProperties(baseItem, this);
            if (baseItem.HasLoadValues())
                base.CopyLoadValues(baseItem);
        }

        public string KennzeichenBezeichnung { get; set; } = null;

        /// <summary>
        /// GEt/Set ParameterBag
        /// </summary>
        public ParameterBag Bag { get; set; }
        public MdeBelegartenFreigabeEinstellungenPosition Clone()
        {
            // MemberwiseClone is shallow, so the clone and the original share the same Bag
            // instance.
            return (MdeBelegartenFreigabeEinstellungenPosition)MemberwiseClone();
        }
    }
}
