/*
 * Parses a scanned barcode string into a name-to-value result. It matches the leading two or three
 * characters against InputTemplates and hands the string to that template's parse function. Each
 * parse function reads one field, adds it to the shared result dictionary and returns the
 * unconsumed rest, so Parse loops until at most two characters remain. Before that loop, Parse
 * tries the colon-separated article formats through ParseSpecial. After a failure it may fall back
 * to an 18-digit SSCC or re-parse through ParseGTINFailed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace belnetor.Mde.Next.Data
{
    public static class BarCodeParser
    {
        /// <summary>
        /// Byte value that ParseTrennzeichen searches for in the ASCII bytes of the input to end a
        /// variable-length field.
        /// </summary>
        private const byte TrennSymbol = 29;

        /// <summary>
        /// Each constant is both a template's Name and the key under which its parsed value is
        /// stored in the result; ScannerInputService checks for these keys to decide whether a scan
        /// fits an input field.
        /// </summary>
        public const string SSCC = "SSCC";
        public const string GTIN = "GTIN";
        public const string Content = "Content";
        public const string Chargenummer = "Chargenummer";
        public const string Herstellungsdatum = "Herstellungsdatum";
        public const string PackDatum = "PackDatum";
        public const string Mindesthaltbarkeitdatum = "Mindesthaltbarkeitdatum";
        public const string Verfallsdatum = "Verfallsdatum";
        public const string ProductVariante = "ProductVariante";
        public const string ProductSpecification = "ProductSpecification";
        public const string Seriennummer = "Seriennummer";
        public const string Menge = "Menge";
        public const string Nettogewicht = "Nettogewicht";
        public const string Bruttogewicht = "Bruttogewicht";
        public const string Laenge31 = "Laenge31";
        /// <summary>
        /// Same string as Laenge31, so values parsed for AI 311 and 312 land under one key;
        /// Breite33 and Laenge33 share a key the same way.
        /// </summary>
        public const string Breite31 = Laenge31;
        public const string DickeTiefeHoehe31 = "DickeTiefeHoehe31";
        public const string FlaecheQuadrat31 = "Flaeche31";
        public const string NettoVolumenLiter = "NettoVolumenLiter";
        public const string NettoVolumenKubik = "NettoVolumenKubik";
        public const string Laenge33 = "Laenge33";
        public const string Breite33 = Laenge33;
        public const string DickeTiefeHoehe33 = "DickeTiefeHoehe33";
        public const string FlaecheQuadrat33 = "Flaeche33";
        public const string BruttoVolumenLiter = "BruttoVolumenLiter";
        public const string BruttoVolumenKubik = "BruttoVolumenKubik";
        public const string BruttoVolumenQuadrat = "NettoVolumenQuadrat";
        public const string MengeInVK = "MengeInVK";
        public const string Artikelnummer = "Artikelnummer";
        public const string NatoStockNumber = "NatoStockNumber";
        public const string GRAI = "GRAI";
        public const string GRAISerienNummer = "GRAISerienNummer";
        public const string KundeGewicht22 = "KundeGewicht22";
        public const string KundeGewicht24 = "KundeGewicht24";
        public const string KundeGewicht25 = "KundeGewicht25";
        public const string KundeGewicht26 = "KundeGewicht26";
        public const string KundeGewicht28 = "KundeGewicht28";
        public const string AuspraegungId = "AuspraegungId";
        
        /// <summary>
        /// Templates are keyed by the two- or three-character prefix that Parse tries, two
        /// characters first. AI is the prefix the parse function strips, which can be longer than
        /// the key, as for "70" and "80". Length is the fixed value width, MaxLength the limit for
        /// a field with no terminating separator, and AnbruchLength the count of digits read before
        /// the value. ParseFunction gets the remaining input and returns what is left after its
        /// field.
        /// </summary>
        internal static readonly Dictionary<string, BarcodeTemplate> InputTemplates = new Dictionary<string, BarcodeTemplate>
        {
            {
                "00", new BarcodeTemplate
                {
                    AI = "00",
                    Name = SSCC,
                    Length = 18,
                    ParseFunction = ParseSimple
                }
            },
            {
                "01", new BarcodeTemplate
                {
                    AI = "01",
                    Name = GTIN,
                    Length = 14,
                    AnbruchLength = 0,
                    ParseFunction = ParseAnbruch
                }
            },
            {
                "02", new BarcodeTemplate
                {
                    AI = "02",
                    Name = GTIN,
                    Length = 14,
                    AnbruchLength = 0,
                    ParseFunction = ParseAnbruch
                }
            },
            {
                "10", new BarcodeTemplate
                {
                    AI = "10",
                    Name = Chargenummer,
                    MaxLength = 20,
                    ParseFunction = ParseTrennzeichen
                }
            },
            {
                "11", new BarcodeTemplate
                {
                    AI = "11",
                    Name = Herstellungsdatum,
                    Length = 6,
                    ExtractFormat = "yyMMdd",
                    ParseFunction = ParseDate
                }
            },
            {
                "13", new BarcodeTemplate
                {
                    AI = "13",
                    Name = PackDatum,
                    Length = 6,
                    ExtractFormat = "yyMMdd",
                    ParseFunction = ParseDate
                }
            },
            {
                "15", new BarcodeTemplate
                {
                    AI = "15",
                    Name = Mindesthaltbarkeitdatum,
                    Length = 6,
                    ExtractFormat = "yyMMdd",
                    ExtractFormat2 = "yyMM",
                    ParseFunction = ParseDate
                }
            },
            {
                "17", new BarcodeTemplate
                {
                    AI = "17",
                    Name = Verfallsdatum,
                    Length = 6,
                    ExtractFormat = "yyMMdd",
                    ParseFunction = ParseDate
                }
            },
            {
                "20", new BarcodeTemplate
                {
                    AI = "20",
                    Name = ProductVariante,
                    Length = 2,
                    ParseFunction = ParseSimple
                }
            },
            {
                "21", new BarcodeTemplate
                {
                    AI = "21",
                    Name = Seriennummer,
                    Length = 2,
                    MaxLength = 20,
                    ParseFunction = ParseTrennzeichen
                }
            },
            {
                "22", new BarcodeTemplate
                {
                    AI = "22",
                    Name = KundeGewicht22,
                    Length = 9,
                    ParseFunction = ParseKundeGewicht
                }
            },
            {
                "24", new BarcodeTemplate
                {
                    AI = "24",
                    Name = KundeGewicht24,
                    Length = 9,
                    ParseFunction = ParseKundeGewicht
                }
            },
            {
                "26", new BarcodeTemplate
                {
                    AI = "26",
                    Name = KundeGewicht26,
                    Length = 9,
                    ParseFunction = ParseKundeGewicht
                }
            },
            {
                "28", new BarcodeTemplate
                {
                    AI = "28",
                    Name = KundeGewicht28,
                    Length = 9,
                    ParseFunction = ParseKundeGewicht
                }
            },
            {
                "30", new BarcodeTemplate
                {
                    AI = "30",
                    Name = Menge,
                    MaxLength = 8,
                    ParseFunction = ParseTrennzeichen
                }
            },
            {
                "310", new BarcodeTemplate
                {
                    AI = "310",
                    Name = Nettogewicht,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "311", new BarcodeTemplate
                {
                    AI = "311",
                    Name = Laenge31,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "312", new BarcodeTemplate
                {
                    AI = "312",
                    Name = Laenge31,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "313", new BarcodeTemplate
                {
                    AI = "313",
                    Name = DickeTiefeHoehe31,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "314", new BarcodeTemplate
                {
                    AI = "314",
                    Name = FlaecheQuadrat31,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "315", new BarcodeTemplate
                {
                    AI = "315",
                    Name = NettoVolumenLiter,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "316", new BarcodeTemplate
                {
                    AI = "316",
                    Name = NettoVolumenKubik,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "330", new BarcodeTemplate
                {
                    AI = "330",
                    Name = Bruttogewicht,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "331", new BarcodeTemplate
                {
                    AI = "331",
                    Name = Laenge33,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "332", new BarcodeTemplate
                {
                    AI = "332",
                    Name = Laenge33,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "333", new BarcodeTemplate
                {
                    AI = "333",
                    Name = DickeTiefeHoehe33,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "334", new BarcodeTemplate
                {
                    AI = "334",
                    Name = FlaecheQuadrat33,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "335", new BarcodeTemplate
                {
                    AI = "335",
                    Name = BruttoVolumenLiter,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "336", new BarcodeTemplate
                {
                    AI = "336",
                    Name = BruttoVolumenKubik,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "337", new BarcodeTemplate
                {
                    AI = "337",
                    Name = BruttoVolumenQuadrat,
                    Length = 6,
                    AnbruchLength = 1,
                    ParseFunction = ParseDecimal
                }
            },
            {
                "37", new BarcodeTemplate
                {
                    AI = "37",
                    Name = MengeInVK,
                    MaxLength = 8,
                    ParseFunction = ParseTrennzeichen
                }
            },
            {
                "93", new BarcodeTemplate
                {
                    AI = "93",
                    Name = Artikelnummer,
                    MaxLength = 30,
                    ParseFunction = ParseTrennzeichen
                }
            },
            {
                "90", new BarcodeTemplate
                {
                    AI = "90",
                    Name = Artikelnummer,
                    MaxLength = 30,
                    ParseFunction = ParseTrennzeichen
                }
            },
            {
                "70", new BarcodeTemplate
                {
                    AI = "7001",
                    Name = NatoStockNumber,
                    Length = 13,
                    ParseFunction = ParseAnbruch
                }
            },
            {
                "80", new BarcodeTemplate
                {
                    AI = "8003",
                    Name = GRAI,
                    Length = 14,
                    MaxLength = 30,
                    ParseFunction = ParseGRAI
                }
            },
            {
                "240", new BarcodeTemplate
                {
                    AI = "240",
                    Name = ProductSpecification,
                    Length = 3,
                    MaxLength = 30,
                    ParseFunction = ParseTrennzeichen
                }
            }
        };
        /// <summary>
        /// Reads exactly Length characters after the AI and returns the rest. For "00" followed by
        /// 18 digits and more text, the 18 digits become the SSCC entry and parsing continues with
        /// the text after them.
        /// </summary>
        private static string ParseSimple(string input, BarcodeTemplate template,
            Dictionary<string, string> values)
        {
            try
            {
                if (input.Length < template.AI.Length + template.Length)
                {
                    throw new BarCodeParserException(template.Name);
                }

                var value = input.Substring(template.AI.Length, template.Length);
                values.Add(template.Name, value);
                return input.Substring(template.AI.Length + template.Length);
            }
            catch (Exception)
            {
                // Any failure here surfaces as BarCodeParserException with the field name. This
                // includes Dictionary.Add throwing because the same field already appeared earlier
                // in the scan.
                throw new BarCodeParserException(template.Name);
            }
        }

        /// <summary>
        /// Reads a variable-length field that ends at the separator byte or at the end of input.
        /// Example with AI "10": for "10ABC", then the separator, then "17...", the bytes start at
        /// index 1 and the separator is found at offset 4. The value is Substring(2, 3) = "ABC",
        /// and the return is Substring(6), which starts at "17".
        /// </summary>
        private static string ParseTrennzeichen(string input, BarcodeTemplate template,
            Dictionary<string, string> values)
        {
            try
            {
                // Starting one character before the value makes the found offset line up: offset
                // minus one is the value length, and offset plus the AI length is the first
                // character after the separator.
                var bResult = Encoding.ASCII.GetBytes(input.Substring(template.AI.Length - 1));
                var index = Array.IndexOf(bResult, TrennSymbol);
                // Without a separator the field runs to the end of input, which is accepted only
                // if it is no longer than MaxLength; a longer unterminated field is rejected.
                if (index < 0 && input.Length > (template.AI.Length + template.MaxLength))
                {
                    throw new BarCodeParserException(template.Name);
                }

                var value = index > 0
                    ? input.Substring(template.AI.Length, index - 1)
                    : input.Substring(template.AI.Length);
                // Unlike the fixed-length parsers, a repeated field overwrites the earlier value
                // instead of failing.
                if (!values.ContainsKey(template.Name))
                {
                    values.Add(template.Name, value);
                }
                else
                {
                    values[template.Name] = value;
                }

                // Returning an empty string when no separator was found ends the caller's loop,
                // since this field consumed the rest.
                return index > 0 ? input.Substring(index + template.AI.Length) : "";
            }
            catch (Exception)
            {
                throw new BarCodeParserException(template.Name);
            }
        }

        /// <summary>
        /// Expects the AI, two further characters and a nine-character field, 13 characters in all
        /// for a two-character AI. Only the five characters at positions 7 to 11 are read, as a
        /// weight with three implied decimals. For "22", "00000", "01250", "X", the weight is 1250
        /// / 1000 = 1.25, stored as text in the current culture, and the input from position 13 on
        /// is returned.
        /// </summary>
        private static string ParseKundeGewicht(string input, BarcodeTemplate template,
            Dictionary<string, string> values)
        {
            try
            {
                if (input.Length < template.AI.Length + 2 + template.Length)
                {
                    throw new BarCodeParserException(template.Name);
                }

                var anbruch = 3;
                var weight = decimal.Parse(input.Substring(7, 5));
                var value = (weight / (decimal)Math.Pow(10, anbruch)).ToString();
                values.Add(template.Name, value);

                return input.Substring((template.AI.Length + template.Length + 2));
            }
            catch
            {
                throw new BarCodeParserException(template.Name);
            }
        }

        /// <summary>
        /// Reads AnbruchLength digits giving the number of decimal places, then Length digits of
        /// value, and divides the value by that power of ten. For "3102001234" with AI "310", the
        /// places digit is 2 and the digits 001234 give 1234. The stored value is 12.34, and the
        /// input after those ten characters is returned. A places digit of 0 stores the number as
        /// read. decimal.ToString follows the current culture, so the decimal mark in the stored
        /// text depends on the device settings.
        /// </summary>
        private static string ParseDecimal(string input, BarcodeTemplate template,
            Dictionary<string, string> values)
        {
            try
            {
                if (input.Length < template.AI.Length + template.AnbruchLength + template.Length)
                {
                    throw new BarCodeParserException(template.Name);
                }

                var anbruch = int.Parse(input.Substring(template.AI.Length, template.AnbruchLength));
                var weight = decimal.Parse(input.Substring(template.AI.Length + template.AnbruchLength,
                    template.Length));
                var value = anbruch > 0 ? (weight / (decimal)Math.Pow(10, anbruch)).ToString() : weight.ToString();
                values.Add(template.Name, value);

                return input.Substring(template.AI.Length + template.Length + template.AnbruchLength);
            }
            catch
            {
                throw new BarCodeParserException(template.Name);
            }
        }

        /// <summary>
        /// Stores Length characters after the AI and any AnbruchLength characters between them, the
        /// latter under the field name plus "Anbruch". With AnbruchLength 0, as for the GTIN
        /// templates, "01" plus 14 digits yields the GTIN and an empty GTINAnbruch entry. For key
        /// "70" the template AI is "7001", so four characters are skipped before the 13-character
        /// value.
        /// </summary>
        private static string ParseAnbruch(string input, BarcodeTemplate template,
            Dictionary<string, string> values)
        {
            try
            {
                if (input.Length < template.AI.Length + template.AnbruchLength + template.Length)
                {
                    throw new BarCodeParserException(template.Name);
                }

                var value = input.Substring(template.AI.Length + template.AnbruchLength, template.Length);
                values.Add(template.Name, value);
                value = input.Substring(template.AI.Length, template.AnbruchLength);
                values.Add(template.Name + "Anbruch", value);
                return input.Substring(template.AI.Length + template.AnbruchLength + template.Length);
            }
            catch
            {
                throw new BarCodeParserException(template.Name);
            }
        }

        /// <summary>
        /// Parses a six-character date after the AI with ExtractFormat and stores
        /// DateTime.ToString(), so the stored text follows the current culture. ArgumentException
        /// from the length check and any parse error both leave as BarCodeParserException.
        /// </summary>
        private static string ParseDate(string input, BarcodeTemplate template, Dictionary<string, string> values)
        {
            try
            {
                if (input.Length < template.AI.Length + template.Length)
                {
                    throw new ArgumentException(template.Name);
                }

                // With day 00, only the yyMM part is parsed, which gives the first of the month.
                // Adding one month and subtracting one day lands on the month's last day, for
                // instance 28 or 29 for February depending on the year.
                var value = input.Substring(template.AI.Length, template.Length);
                // Day 00 of a best-before or expiry date means the last day of that month.
                var date = value.EndsWith("00") && (template.Name == Mindesthaltbarkeitdatum || template.Name == Verfallsdatum)
                    ? DateTime.ParseExact(value.Substring(0, 4), "yyMM", System.Globalization.CultureInfo.InvariantCulture).AddMonths(1).AddDays(-1)
                    : DateTime.ParseExact(value, template.ExtractFormat,
                    System.Globalization.CultureInfo.InvariantCulture);
                // Two-digit years that the invariant calendar maps into the 1900s are moved
                // forward a century, so the result lies in 2000 or later.
                if (date.Year < 2000)
                {
                    date = date.AddYears(100);
                }

                values.Add(template.Name, date.ToString());

                return input.Substring((template.AI.Length + template.Length));
            }
            catch (Exception)
            {
                throw new BarCodeParserException(template.Name);
            }
        }

        /// <summary>
        /// For key "80" the AI is "8003", so four characters are skipped before the Length
        /// characters. Those characters are stored under the GTIN key. The remainder then goes to
        /// ParseTrennzeichen with an AI-less template, so the trailing variable part is stored as
        /// GRAISerienNummer, up to 20 characters.
        /// </summary>
        private static string ParseGRAI(string input, BarcodeTemplate template, Dictionary<string, string> values)
        {
            try
            {
                if (input.Length < 4 && input.Substring(0, 4) != template.AI)
                {
                    throw new BarCodeParserException(template.Name);
                }

                var value = input.Substring(template.AI.Length, template.Length);
                values.Add(GTIN, value);
                input = input.Substring(template.AI.Length + template.Length);
                var barcodeTemplate = new BarcodeTemplate()
                {
                    AI = "",
                    Name = GRAISerienNummer,
                    MaxLength = 20
                };
                return ParseTrennzeichen(input, barcodeTemplate, values);
            }
            catch (Exception)
            {
                throw new BarCodeParserException(template.Name);
            }
        }

        /// <summary>
        /// Handles article scans that are plain text joined by a separator instead of AIs, and adds
        /// nothing when the separator is absent. Two parts give the article number plus either the
        /// AuspraegungId (for ":") or the Chargenummer (for "::"). Three or more parts give
        /// article, AuspraegungId and Chargenummer. Example: "A1::C7" yields Artikelnummer A1 and
        /// Chargenummer C7.
        /// </summary>
        private static void ParseSpecial(string input, Dictionary<string, string> values,
            string separator)
        {
            if (!input.Contains(separator))
            {
                return;
            }

            var split = input.Split(new[] { separator }, StringSplitOptions.None);
            values.Add(Artikelnummer, split[0]);
            if (split.Length > 2)
            {
                values.Add(AuspraegungId, split[1]);
                values.Add(Chargenummer, split[2]);
            }
            else
            {
                values.Add(separator == ":" ? AuspraegungId : Chargenummer, split[1]);
            }
        }
        /// <summary>
        /// Re-parses the original barcode after a failure in which a GTIN had already been read,
        /// looking up two-character keys only. A GTIN template is cloned before AnbruchLength is
        /// set, so the shared entry in InputTemplates stays unchanged. Any exception makes it
        /// return null, which Parse turns into a rethrow of the first error.
        /// </summary>
        private static BarCodeResult ParseGTINFailed(string input)
        {
            try
            {
                BarcodeTemplate subTemplate = null;
                var values = new BarCodeResult();

                while (input.Length > 2)
                {
                    var key = input.Substring(0, 2);
                    if (InputTemplates.ContainsKey(key))
                    {
                        subTemplate = InputTemplates[key];
                    }

                    if (subTemplate == null)
                    {
                        throw new BarCodeParserException("No Template");
                    }

                    if (subTemplate.Name == GTIN)
                    {
                        subTemplate = subTemplate.Clone();
                        subTemplate.AnbruchLength = 0;
                    }

                    input = subTemplate.ParseFunction(input, subTemplate, values);
                }

                return values;
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// Returns the fields found in input, treating the AIs listed in the semicolon-separated
        /// ignoreAis as unknown. Most failures end in the catch, which returns an SSCC, a re-parse,
        /// a partial result or an empty result, and rethrows when the GTIN re-parse returns null.
        /// </summary>
        public static BarCodeResult Parse(string input, string ignoreAis)
        {
            var barcode = input;
            var result = new BarCodeResult();
            // Trimming each entry lets "00; 10" ignore both "00" and "10"; an empty or blank
            // ignoreAis ignores nothing.
            var separators = string.IsNullOrWhiteSpace(ignoreAis) ? new string[0] : ignoreAis.Split(';').Select(a => a.Trim()).ToArray();

            try
            {
                if (string.IsNullOrWhiteSpace(input))
                {
                    throw new BarCodeParserException();
                }

                if (input.Length < 2)
                {
                    throw new BarCodeParserException();
                }

                BarcodeTemplate subTemplate = null;

                // The double-colon form must be tried first. Split on a single colon, "A1::C7"
                // gives A1, an empty part and C7, which would be stored as an empty AuspraegungId
                // plus Chargenummer C7.
                ParseSpecial(input, result, "::");
                if (result.Any())
                {
                    return result;
                }

                ParseSpecial(input, result, ":");
                if (result.Any())
                {
                    return result;
                }

                // Each pass consumes one field; when two or fewer characters remain, they are left
                // unparsed.
                while (input.Length > 2)
                {
                    var key = input.Substring(0, 2);
                    // The two-character key is tried first and then the first three characters, so
                    // AIs such as "310" that have no two-character entry are reached; an ignored
                    // key counts as missing.
                    subTemplate = InputTemplates.ContainsKey(key) && !separators.Contains(key) ? InputTemplates[key] : null;

                    if (subTemplate == null)
                    {
                        key = input.Substring(0, 3);
                        subTemplate = InputTemplates.ContainsKey(key) && !separators.Contains(key) ? InputTemplates[key] : null;
                        if (subTemplate == null)
                        {
                            throw new BarCodeParserException("No Template");
                        }
                    }

                    input = subTemplate.ParseFunction(input, subTemplate, result);
                }

                // A scan that yielded only a Chargenummer is discarded, so the SSCC check below
                // can still apply.
                if (result.ContainsKey(Chargenummer) && result.Count == 1)
                {
                    result.Clear();
                }

                // An 18-digit number with no other match is taken as an SSCC. Any 18 digits fit in
                // a long, so TryParse works as the digit check here.
                if (!result.Any() && barcode.Length == InputTemplates["00"].Length && long.TryParse(barcode, out _))
                {
                    result.Add(SSCC, barcode);
                }
                
                return result;
            }
            catch
            {
                // The same SSCC fallback covers inputs whose leading characters matched no
                // template. Whitespace-only input also reaches this catch; with no GTIN read, it
                // ends with an empty result instead of an exception.
                if (!result.Any() && barcode.Length == InputTemplates["00"].Length && long.TryParse(barcode, out _))
                {
                    result.Add(SSCC, barcode);
                    return result;
                }

                // When a GTIN was read before the failure, the whole barcode is parsed again from
                // the start by ParseGTINFailed.
                if (result.ContainsKey(GTIN))
                {
                    result = ParseGTINFailed(barcode);
                }

                if (result == null)
                {
                    throw;
                }

                return result;
            }
        }
    }
}
