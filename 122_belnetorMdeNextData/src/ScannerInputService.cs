/*
 * Turns a scan for one input field into a BarCodeResult and checks whether it holds any key that
 * field accepts. Quantity scans are read as a plain decimal; other fields go through
 * BarCodeParser.Parse with an ignore list that GetIgnoreAI builds from the document type. The
 * per-field key lists at the end drive Validate.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace belnetor.Mde.Next.Data
{
    public static class ScannerInputService
    {
        /// <summary>
        /// True when output holds at least one key from the field's list; a field outside the
        /// switch gets an empty list and is never valid.
        /// </summary>
        public static bool Validate(ScanField field, Dictionary<string, string> output)
        {
            var valid = new List<string>();
            switch (field)
            {
                case ScanField.Lagerplatz: valid.AddRange(LagerInput); break;
                case ScanField.VeNummer: valid.AddRange(VeNummerInput); break;
                case ScanField.Menge: valid.AddRange(MengeInput); break;
            }

            return valid.Exists(k => output.ContainsKey(k));
        }

        /// <summary>
        /// The work is synchronous and the result is wrapped in a completed task. A Menge input
        /// that is not a decimal yields an empty result rather than an error, while exceptions from
        /// BarCodeParser.Parse reach the caller.
        /// </summary>
        public static Task<BarCodeResult> Parse(ScanField field, string input, MdeBelegartenItem mdeBelegart)
        {
            try
            {
                var result = new BarCodeResult();
                if (field == ScanField.Menge)
                {
                    if (decimal.TryParse(input, out decimal decMenge))
                    {
                        result.Add(BarCodeParser.Menge, input);
                    }
                    return Task.FromResult(result);
                }

                result = BarCodeParser.Parse(input, GetIgnoreAI(field, mdeBelegart));
                if (Validate(field, result))
                {
                    return Task.FromResult(result);
                }

                return Task.FromResult(result);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds the semicolon-joined list that BarCodeParser.Parse splits again. It starts with
        /// the document type's own setting from property 10103, which may already hold several
        /// entries. Without a document type, nothing is ignored.
        /// </summary>
        private static string GetIgnoreAI(ScanField field, MdeBelegartenItem mdeBelegart)
        {
            if (mdeBelegart == null) return "";

            var ignoreAiList = new List<string>();
            var belegartIgnoreAi = mdeBelegart.GetProperty<string>(10103);
            if (!string.IsNullOrWhiteSpace(belegartIgnoreAi))
            {
                ignoreAiList.Add(belegartIgnoreAi);
            }

            switch (field)
            {
                case ScanField.Lagerplatz:
                {
                    // During an inventory, the SSCC template's AI is added for Lagerplatz scans,
                    // so a leading "00" is not parsed as an SSCC there.
                    if (mdeBelegart.IstInventurBool)
                    {
                        var aiSscc = BarCodeParser.InputTemplates.Values
                            .FirstOrDefault(a => a.Name == BarCodeParser.SSCC)?.AI;
                        if (!string.IsNullOrWhiteSpace(aiSscc)) ignoreAiList.Add(aiSscc);
                    }

                    break;
                }
                case ScanField.VeNummer: break;
                case ScanField.Menge: break;
            }

            return string.Join(";", ignoreAiList);

        }
        /// <summary>
        /// Lagerplatz scans count as valid when they yield an SSCC or a NatoStockNumber entry.
        /// </summary>
        public static string[] LagerInput { get; } = {
            BarCodeParser.SSCC,
            BarCodeParser.NatoStockNumber,
        };

        public static string[] VeNummerInput { get; } =
        {
            BarCodeParser.SSCC,
            BarCodeParser.GTIN,
            BarCodeParser.Content,
        };

        /// <summary>
        /// Any of the weight, dimension, area or volume keys from the 31x and 33x templates, or a
        /// count, makes a Menge result valid.
        /// </summary>
        public static string[] MengeInput { get; } =
        {
            BarCodeParser.Nettogewicht,
            BarCodeParser.Laenge31,
            BarCodeParser.Breite31,
            BarCodeParser.FlaecheQuadrat31,
            BarCodeParser.DickeTiefeHoehe31,
            BarCodeParser.NettoVolumenLiter,
            BarCodeParser.NettoVolumenKubik,
            BarCodeParser.Bruttogewicht,
            BarCodeParser.Laenge33,
            BarCodeParser.Breite33,
            BarCodeParser.FlaecheQuadrat33,
            BarCodeParser.DickeTiefeHoehe33,
            BarCodeParser.BruttoVolumenLiter,
            BarCodeParser.BruttoVolumenKubik,
            BarCodeParser.BruttoVolumenQuadrat,
            BarCodeParser.Menge,
            BarCodeParser.MengeInVK,
            BarCodeParser.Menge,
            BarCodeParser.GRAI
        };
    }
}
