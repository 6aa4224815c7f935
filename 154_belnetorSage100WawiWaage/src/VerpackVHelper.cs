/*
 * Builds the order record that is sent to a scale. A production order is looked up by its document
 * id, and article data and user-defined weight fields are turned into target and tare weights in
 * grams. SaveOrdersOut then writes the record as XML into the scale's upload folder, where the
 * upload step picks it up.
 */
using System;
using System.IO;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Waage.Helpers;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;

namespace belnetor.Sage100.Wawi.Waage
{
    public static class VerpackVHelper
    {
        /// <summary>
        /// Ruft die Daten für die Waage ab
        /// </summary>
        public static OrderOut GetOrderOut(Mandant mandant, belnetor.Waage.Core.Waage waage, int belId, string charge)
        {
            Beleg beleg = FertigungsAuftragProvider.Get(mandant, belId);

            // The scale record takes an integer product number, so any non-numeric article number
            // stops the export.
            if (!int.TryParse(beleg.Artikelnummer, out int artikelnummer))
                throw new NotSupportedException("Nur nummerische Artikelnummern erlaubt.");

            // The default tare is gross minus net weight in kg, with missing values counted as 0;
            // for example 1.25 − 1.00 gives 0.25 kg. A non-zero USER_Taragewicht replaces it.
            var taraGewicht = (decimal)(beleg.ArtikelVariant(mandant).UserDefinedFields["USER_GewichtVKBrutto"].GetValue<decimal>() ?? 0)
                               - (decimal)(beleg.ArtikelVariant(mandant).UserDefinedFields["USER_GewichtVKNetto"].GetValue<decimal>() ?? 0);

            if (beleg.ArtikelVariant(mandant).UserDefinedFields.Contains("USER_Taragewicht"))
            {
                var tara = beleg.ArtikelVariant(mandant).UserDefinedFields["USER_Taragewicht"].GetValue<decimal>();

                if (tara.GetValueOrDefault() != 0)
                    taraGewicht = tara.Value;
            }

            OrderOut order = new OrderOut
            {
                WaageId = waage.WaageId,
                IdentNo = beleg.BelegHandle.ToString(),
                OrderNo = beleg.BelegHandle.ToString(),
                OrderTarget = beleg.Fertigungsmenge - beleg.IstMenge,
                Product_No = artikelnummer,
                Product_Name = beleg.Matchcode.Left(25),
                Product_Target = (decimal)(beleg.ArtikelVariant(mandant).UserDefinedFields["USER_GewichtVKNetto"].GetValue<decimal>() ?? 0) * 1000,//von kg in g
                Unit = beleg.ArtikelItem(mandant).Lagermengeneinheit,
                ChargeNo = charge,
                Tare = taraGewicht*1000, // von kg in g
                TU2 = 0,
                TU1 = 0,
                TO1 = 0,
                TO2 = 0
            };

            // Only a positive tare switches the tare mode to Field; for example 0.25 kg becomes
            // Tare 250 g and mode Field, while 0 leaves it Undefined.
            order.Taremode = order.Tare > 0 ? TareMode.Field : TareMode.Undefined;

            if (beleg.ArtikelItem(mandant).UserDefinedFields.Contains("USER_FastecOperationQuantityFactor"))
                order.Tracks = beleg.ArtikelItem(mandant).UserDefinedFields["USER_FastecOperationQuantityFactor"].Value.ToInt32();

            return order;
        }

        /// <summary>
        /// speichern des Auftrages im Waage-Transferverzeichnis zum Upload
        /// </summary>
        public static void SaveOrdersOut(belnetor.Waage.Core.Waage waage, int belId, OrderOut orderOut)
        {
            try
            {
                // The scale's folder name is its id padded to two digits, for example 3 becomes
                // "03".
                var path = Path.Combine(waage.TransferPath, "WaageUpload", waage.WaageId.ToString().PadLeft(2, '0'));
                Directory.CreateDirectory(path);
                // The name "Order_<belId>.xml" matches the "order_" filter in UploadFiles and
                // carries the document id after the underscore.
                VerpackVTools.SerializeOrderOut(orderOut, $"{path}\\Order_{belId}.xml");
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
