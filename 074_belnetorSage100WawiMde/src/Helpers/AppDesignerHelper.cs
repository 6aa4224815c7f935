using System.Collections.Generic;
using belnetor.Mde;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Mde.Helpers
{
    /// <summary>
    /// Helpers für AppDesigner (Runtime- und Designtime-Methoden werden in einer gemeinsamen Klasse verwendet)
    /// </summary>
    public static class AppDesignerHelper
    {
        #region Runtime and Designtime

        /// <summary>
        /// Holt die Schlüssel aus dem AppDesigner
        /// </summary>
        /// <param name="parameterRecordKey">Schlüssel</param>
        /// <returns>Liste der Mde.MdeBelegAppDesignerKey</returns>
        public static List<MdeBelegAppDesignerKey> GetMdeBelegKeys(NamedParameter parameterRecordKey)
        {
            // A null parameter yields an empty list instead of an error.
            var list = new List<MdeBelegAppDesignerKey>();

            // Schlüssel
            parameterRecordKey?.ValueList.ForEach(v =>
            {
                // Each value is "session:machine:document ID[:table mode]", for example
                // "12:PC01:4711:1" gives session 12, machine "PC01", document 4711 and table mode
                // 1.
                var keySegments = v.Value.FormatUnQuoted().Split(':');
                var recordKey = new MdeBelegAppDesignerKey
                {
                    SessionID = keySegments[0].ToInt32(),
                    MachineID = keySegments[1],
                    MdeBelID = long.Parse(keySegments[2]),
                };

                // The table mode segment is optional; without it the key keeps its default table
                // mode.
                if (keySegments.Length > 3)
                    recordKey.TableMode = (TableMode)keySegments[3].ToInt16();

                list.Add(recordKey);
            });

            return list;
        }

        /// <summary>
        /// Liste der MdeBelegAppDesignerKey in eine Liste von MdeBelegKey konvertieren (downgrade), da nicht alle Typen übergeben werden können
        /// </summary>
        /// <param name="keys">Liste der MdeBelegAppDesignerKey</param>
        /// <returns>Liste der MdeBelegKey</returns>
        public static List<MdeBelegKey> ToMdeBelegKeys(List<MdeBelegAppDesignerKey> keys)
        {
            var mdeKeys = new List<MdeBelegKey>();
            // Each key is added as its base type, so the extra designer fields are not passed on.
            keys.ForEach(k => mdeKeys.Add(k));
            return mdeKeys;
        }

        /// <summary>
        /// Holt die Schlüssel aus dem AppDesigner
        /// </summary>
        /// <param name="parameterRecordKey">Schlüssel</param>
        /// <returns>Liste der Mde.MdeBelegLagerbestandKey</returns>
        public static List<MdeBelegLagerbestandKey> GetMdeBelegLagerbestandKeys(NamedParameter parameterRecordKey)
        {
            List<MdeBelegLagerbestandKey> list = new List<MdeBelegLagerbestandKey>();

            // Schlüssel
            parameterRecordKey?.ValueList.ForEach(v =>
            {
                // Requires six segments: connection, article number, variant, storage location,
                // batch and serial number; fewer segments throw an index error.
                var keySegments = v.Value.FormatUnQuoted().Split(':');
                var recordKey = new MdeBelegLagerbestandKey
                {
                    ConnId = keySegments[0].ToInt32(),
                    Artikelnummer = keySegments[1],
                    AuspraegungId = keySegments[2].ToInt32(),
                    LagerplatzId = keySegments[3].ToInt32(),
                    Charge = keySegments[4],
                    Seriennummer = keySegments[5]
                };

                list.Add(recordKey);
            });

            return list;
        }
        #endregion
    }
}
