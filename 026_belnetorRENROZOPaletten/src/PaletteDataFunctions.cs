/*
 * Builds and decodes the 18-digit shipping-unit numbers (NVE) of pallets and fills a pallet's
 * derived fields using the caller's connection and transaction. New numbers come from database
 * counters drawn through GetPalettenTan. GetNextPalettennummer makes a pallet number from a
 * workstation counter, PaletteId2Versandeinheit wraps it with reserve digit, plant number and
 * check digit, and Versandeinheit2PalId reads the ID back out. SetNewVersandeinheit chains these
 * and then formats the display strings. The remaining methods set the carrier and the release
 * status, and draw running numbers per charge, production order and document only where none is
 * set yet.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Seriennummern;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.Data.Data;
using Dapper;

namespace belnetor.RENROZO.Paletten
{
    public static class PaletteDataFunctions
    {
        /// <summary>
        /// Digits in a complete NVE: one reserve digit, 16 shared by plant number and pallet ID
        /// part, and one check digit.
        /// </summary>
        public const int NveLength = 18;

        /// <summary>
        /// Draws the next value of the counter named by key for client manId through
        /// dbo.abaGetPalettenTan inside trans; the callers below build one key per workstation,
        /// production order or document.
        /// </summary>
        public static int GetPalettenTan(this IDbConnection conn, IDbTransaction trans, string key, short manId, int increment = 1)
        {
            return DapperIntegration.GetTan(conn, manId, "dbo.abaGetPalettenTan", key, increment, trans);
        }

        /// <summary>
        /// Returns the mod-10 check digit for the 17-digit NVE body, weighting the digits 3, 1, 3
        /// and so on from the left. Example: "00000000000000001" has weighted sum 3, because only
        /// the last digit counts and it has weight 3, so the digit is 7.
        /// </summary>
        public static int GetCkeckDigit(string input)
        {
            int multiplier, checksum;
            long dummy;

            if (!long.TryParse(input, out dummy))
                throw new ArgumentException(@"Invalid input");
            if (input.Length != 17)
                throw new ArgumentException(@"Invalid input");

            multiplier = 3;
            checksum = 0;

            for (var i = 0; i < input.Length; i++)
            {
                // input[i] adds the character code, not the digit ('0' is 48). The 17 weights sum
                // to 35 (nine 3s and eight 1s), so the extra amount is 48 × 35 = 1680. That is a
                // multiple of ten, so the check digit comes out the same as with digit values.
                checksum += input[i] * multiplier;
                multiplier = multiplier == 3 ? 1 : 3;
            }

            // Distance up to the next multiple of ten, from 0 to 9: for 1683 it is 1690 − 1683 =
            // 7, and a sum already divisible by ten gives 0.
            return ((checksum + 9) / 10) * 10 - checksum;
        }

        public static int GetNextPalettennummer(IDbConnection conn, IDbTransaction trans, short manId, short arbeitsplatzNummer = 0)
        {
            var arbeitsplatz = arbeitsplatzNummer.ToString();
            // Keeps the last two digits of the workstation number, zero-padded: 7 gives "07" and
            // 123 gives "23".
            arbeitsplatz = arbeitsplatz.Length > 2 ? arbeitsplatz.Substring(arbeitsplatz.Length - 2) : arbeitsplatzNummer.ToString("00");
            var palNoString = arbeitsplatz + GetPalettenTan(conn, trans, $"Palette-{arbeitsplatz}", manId).ToString("000000");
            // Workstation 7 with counter value 42 gives "07000042", which parses to 7000042, so
            // the leading zero is lost in the int. A counter value of a million or more adds
            // digits instead of being cut.
            return int.Parse(palNoString);
        }

        public static int GetBetriebNummer(IDbConnection conn, IDbTransaction trans, short manId)
        {
            var betriebNummerString = MandantPropertyManager.GetValue(conn, trans, manId, (int) MandantPropertiesPalettierung.MAN_PROP_BETRIEBSNUMMER);
            int nr;
            // A missing or non-numeric plant number yields 0 rather than an error.
            int.TryParse(betriebNummerString, out nr);
            return nr;
        }

        public static long PaletteId2Versandeinheit(IDbConnection conn, IDbTransaction trans, short manId, int palId, int externalILN = 0)        
        { 
            int nveTotalLength = 16;

            var plantNr = externalILN == 0 ? GetBetriebNummer(conn, trans, manId) : externalILN;
            var idPart2Length = nveTotalLength - plantNr.ToString().Length;
            var idPart2 = palId.ToString();
            // Example: plant number 4012345 (7 digits) leaves 9 digits for the ID, so pallet
            // 7000042 becomes "007000042". An ID longer than 9 digits keeps only its last 9.
            idPart2 = idPart2.Length > idPart2Length ? idPart2.Substring(idPart2.Length - idPart2Length) : idPart2.PadLeft(idPart2Length, '0');

            var reserveZiffer = MandantPropertyManager.GetIntValue(conn, trans, manId, (int)MandantPropertiesPalettierung.MAN_PROP_NVE_RESERVEZIFFER);            
            // The reserve digit must print as one character, so 10 or -1 are refused.
            if (reserveZiffer.ToString().Length > 1)            
                throw new InvalidCastException($"Something is wrong with MAN_PROP_NVE_RESERVEZIFFER Mandant PropertyId: {(int)MandantPropertiesPalettierung.MAN_PROP_NVE_RESERVEZIFFER}");
            

            var nveBasis = $"{reserveZiffer}{plantNr}{idPart2}";
            // Reserve digit 3 with the values above gives the 17 digits "3" + "4012345" +
            // "007000042" that GetCkeckDigit requires, and the check digit makes 18. With reserve
            // digit 0 the parsed long has only 17 digits.
            nveBasis = $"{nveBasis}{GetCkeckDigit(nveBasis)}";
            return long.Parse(nveBasis);
        }


        /// <summary>
        /// The code is read as 18 digits: the leading zeros that the number drops (reserve digit 0)
        /// are put back, and a longer code is refused. The pallet ID is read from the digits just
        /// before the check digit, and the length of the ID format property (default 8) gives how many.
        /// </summary>
        public static int Versandeinheit2PalId(IDbConnection conn, IDbTransaction trans, short manId, long versandeinheit)
        {
            var idFormat = MandantPropertyManager.GetValue(conn, trans, manId, (int)MandantPropertiesPalettierung.MAN_PROP_NVE_ID_FORMAT, "00000000");
            var palIdLength = idFormat.Length;

            var vll = versandeinheit.ToString().PadLeft(NveLength, '0');
            if (vll.Length != NveLength) throw new ArgumentException($"Invalid versandeinheit: {versandeinheit}.");
            // Skips the check digit and reads the palIdLength digits before it. For
            // "34012345007000042" plus check digit and length 8, Substring(9, 8) gives "07000042",
            // that is 7000042.
            return int.Parse(vll.Substring(vll.Length - (palIdLength + 1), palIdLength));
        }

       
        
        /// <summary>
        /// Fills the display strings with .NET custom numeric formats read from client properties.
        /// The ID format is the same property whose length Versandeinheit2PalId uses, and a missing
        /// parent NVE stays null.
        /// </summary>
        private static void InitFormattedProperties( IDbConnection connection,  IDbTransaction transaction, PaletteItem palette)
        {
            var nveFormat = MandantPropertyManager.GetValue(connection, transaction, palette.Mandant,(int) MandantPropertiesPalettierung.MAN_PROP_SHOW_NVE_WITH_PLACE_HOLDER);

            palette.VersandeinheitFormatiert = palette.Versandeinheit.ToString(nveFormat);
            palette.VaterVersandeinheitFormatiert = palette.VaterVersandeinheit?.ToString(nveFormat);

            var idFormat = MandantPropertyManager.GetValue(connection, transaction, palette.Mandant, (int)MandantPropertiesPalettierung.MAN_PROP_NVE_ID_FORMAT);
            palette.PalIDFormatiert = palette.PalID.ToString(idFormat);
        }
        
        public static void SetNewVersandeinheit( IDbConnection conn,  IDbTransaction trans, PaletteItem palette, short manId, long versandeinheit, short belegJahr, int externalILN, short machineNummer)
        {
            if (palette.Versandeinheit > 0 && palette.Versandeinheit.ToString().Length == NveLength)
                throw new InvalidOperationException($"versandeinheit {versandeinheit} already inititalized");

            // This reads the palette's current number: a palette that already carries one needs a
            // nonzero document year.
            if (palette.Versandeinheit > 0 && belegJahr == 0)
                throw new ArgumentException("Belegjahr required if Versandeinheit provided");

            // The argument's digit count picks the case. 18 digits are taken as they are, 17
            // digits get their check digit appended, and fewer digits (including 0) make a new
            // pallet number and NVE. Example: 34012345007000042 becomes 340123450070000420 plus
            // the check digit.
            if (versandeinheit.ToString().Length == NveLength) 
                palette.Versandeinheit = versandeinheit;

            if (versandeinheit.ToString().Length == NveLength - 1)            
                palette.Versandeinheit = (versandeinheit * 10) + GetCkeckDigit(versandeinheit.ToString());
            
            if (versandeinheit.ToString().Length < NveLength - 1)
            {
                palette.PalID = GetNextPalettennummer(conn, trans, manId, machineNummer);
                palette.Versandeinheit = PaletteId2Versandeinheit(conn, trans, manId, palette.PalID, externalILN);
            }

            // Runs in every case, so PalID is always read back from the stored NVE, also for
            // numbers passed in from outside. Formatting comes last because it reads both final
            // values.
            palette.PalID = Versandeinheit2PalId(conn, trans, manId, palette.Versandeinheit);
            palette.Belegjahr = belegJahr;
            InitFormattedProperties(conn, trans, palette);
        }

        /// <summary>
        /// Sets the carrier named in the production document's optional USER_CyrerenPalette
        /// column. Any missing piece (no document, no column, empty value or no matching carrier)
        /// leaves the palette unchanged.
        /// </summary>
        public static void InitLadungstraegerCyreren(IDbConnection conn, IDbTransaction trans, short manId, int belId, PaletteItem palette)
        {
            if (belId == 0)
                return;

            // The column is optional, so its existence is checked before the select, which would
            // fail on a database without it.
            if (!conn.ColumnExists(trans, "ELBELORPpsFaBelege", "USER_CyrerenPalette"))
                return;

            const string cyrerenPaletteSql = @"
select b.USER_CyrerenPalette
from ELBELORPpsFaBelege b with (readuncommitted)
where b.Mandant = @manId
and b.BelID = @belId";

            var artikelLt = conn.ExecuteScalar<string>(cyrerenPaletteSql, new {manId, belId}, trans);
            if (string.IsNullOrWhiteSpace(artikelLt))
                return;

            // Carriers without an article number are dropped first, so ToLower below is never
            // called on null. The first case-insensitive match wins.
            var ltList = LadungstraegerData.Get(conn, trans, manId, Ladungstraegertyp.Ladungstraeger).Where(c => !string.IsNullOrWhiteSpace(c.Artikelnummer));
            var lt = ltList.FirstOrDefault(c => c.Artikelnummer.ToLower() == artikelLt.ToLower());

            if (lt == null || string.IsNullOrWhiteSpace(lt.Ladungstraeger))
                return;

            palette.SetLadungstraeger(lt);
        }

        public static void InitFreigabeStatus(IDbConnection conn, IDbTransaction trans, short manId, string benutzer, PaletteItem palette, List<belnetor.Shared.Data.ChargeItem> chargen = null, List<belnetor.Shared.Data.SeriennummerItem> seriennummern = null)
        {
            var chargeFreigabestatus = (FreigabeStatus)MandantPropertyManager.GetShortValue(conn, trans, manId, (int)MandantPropertiesPalettierung.MAN_PROP_CHARGEN_FREIGABE_STATUS_INITIAL);
            var snFreigabestatus = (FreigabeStatus)MandantPropertyManager.GetShortValue(conn, trans, manId, (int)MandantPropertiesPalettierung.MAN_PROP_SERIENNR_FREIGABE_STATUS_INITIAL);

            var pos = palette.Positionen.ToFlatList();

            if (palette.FreigabeStatus == FreigabeStatus.Unset)
                palette.FreigabeStatus = chargeFreigabestatus;

            // While the status is still Unset, a palette without charges, or with charges but no
            // serial numbers, becomes Unimportant. The two checks below may replace this.
            if (!pos.Exists(p => p.Chargen.Count > 0) && palette.FreigabeStatus == FreigabeStatus.Unset)
                palette.FreigabeStatus = FreigabeStatus.Unimportant;

            if (!pos.Exists(p => p.Seriennummern.Count > 0) && palette.FreigabeStatus == FreigabeStatus.Unset)
                palette.FreigabeStatus = FreigabeStatus.Unimportant;

            if (pos.Exists(p => p.Chargen.Count > 0))
                palette.FreigabeStatus = chargeFreigabestatus; // overrides what was set above but ensures that freigabestatus will be calculate from charge if applicable    

            if (pos.Exists(p => p.Seriennummern.Count > 0))
                palette.FreigabeStatus = snFreigabestatus; // overrides what was set above but ensures that freigabestatus will be calculate from seriennummer if applicable

            foreach (var p in pos)
            {
                foreach (var charge in p.Chargen.Select(c => c.Charge))
                {
                    // The lookup is case-insensitive. List entries that are not the belnetor.RVB
                    // subtype cast to null and are read from the database like missing ones.
                    var chargeItem = chargen?.Find(c => c.Charge != null && c.Charge.ToLower() == charge.ToLower()) as belnetor.RENROZO.Chargen.ChargeItem;
                    if (chargeItem != null)
                    {
                        // A found charge under an initial charge status of Gesperrt sets the
                        // palette to Gesperrt outright; otherwise the charge's own status is
                        // combined with the current palette status.
                        if (chargeFreigabestatus == FreigabeStatus.Gesperrt)
                            palette.FreigabeStatus = FreigabeStatus.Gesperrt;
                        else
                            palette.FreigabeStatus = FreigabeCalculator.GetFreigabestatus(palette.FreigabeStatus, chargeItem.abaFreigabeStatus);
                    }
                    else
                    {
						// Charges not in the list are read from the database by article, variant
						// (0 when none) and charge.
						palette.FreigabeStatus = FreigabeCalculator.GetFreigabestatus(palette.FreigabeStatus, belnetor.RENROZO.Chargen.FreigabeFunctions.GetFreigabeStatus(conn, trans, manId, p.Artikelnummer, p.AuspraegungID.GetValueOrDefault(), charge));
                    }
                }

                foreach (var seriennummer in p.Seriennummern.Select(c => c.Seriennummer))
                {
                    // Serial numbers go through the same steps as charges, using the serial-number
                    // initial status and lookup.
                    var sn = seriennummern?.Find(s => s.Seriennummer != null && s.Seriennummer.ToLower() == seriennummer.ToLower()) as belnetor.RENROZO.Seriennummern.SeriennummerItem;
                    if (sn != null)
                    {
                        if (snFreigabestatus == FreigabeStatus.Gesperrt)
                            palette.FreigabeStatus = FreigabeStatus.Gesperrt;
                        else
                            palette.FreigabeStatus = FreigabeCalculator.GetFreigabestatus(palette.FreigabeStatus, sn.abaFreigabeStatus);
                    }
                    else
                    {
						palette.FreigabeStatus = FreigabeCalculator.GetFreigabestatus(palette.FreigabeStatus, belnetor.RENROZO.Seriennummern.FreigabeFunctions.GetFreigabeStatus(conn, trans, manId, p.Artikelnummer, p.AuspraegungID.GetValueOrDefault(), seriennummer));
                    }
                }
            }

            // Unset can reach this point when the initial status property is Unset and nothing
            // above replaced it.
            if (palette.FreigabeStatus == FreigabeStatus.Unset)
                palette.FreigabeStatus = FreigabeStatus.Freigegeben;        
        }
        
        public static void CalcLfdNummerInCharge(IDbConnection conn, IDbTransaction trans, short manId, PaletteItem palette)
        {
            var positionen = palette.Positionen;          
            foreach (var pos in positionen)
            {
                // Each of the two running numbers is drawn only when missing, so calling again
                // never redraws an existing one.
                var chargen = pos.Chargen.Where(c => !c.LfdNummerInCharge.HasValue || !c.LfdNummerInArtikelCharge.HasValue);

                foreach (var c in chargen)
                {
                    // Example: article A100, variant 2 and charge C7 give the key
                    // "abaPalArtChNr:=A100::2::C7". The plain charge counter uses
                    // "abaPalChNr:=C7", which all articles with that charge share. A null variant
                    // leaves an empty part.
                    var artikelNrInCharge = $"{pos.Artikelnummer}::{pos.AuspraegungID}::{c.Charge}";
                        
                    if (!c.LfdNummerInCharge.HasValue)
                        c.LfdNummerInCharge = ChargeDataFunctions.GetChargenTan(conn, trans, "abaPalChNr:=" + c.Charge, manId, 1);

                    if (!c.LfdNummerInArtikelCharge.HasValue)
                        c.LfdNummerInArtikelCharge = ChargeDataFunctions.GetChargenTan(conn, trans, "abaPalArtChNr:=" + artikelNrInCharge, manId, 1);
                }
            }
        }

        public static void CalcLfdNummerInFertigungsauftrag(IDbConnection conn, IDbTransaction trans, short manId, PaletteItem palette)
        {
            // Only palettes with a production order and no number yet draw one; null and 0 count
            // alike. Order 4711 uses the key "abaPalLfdNrFA:=4711".
            if (palette.ProdAuftragNr.GetValueOrDefault() > 0 && palette.LfdNummerInFA.GetValueOrDefault() == 0)
                palette.LfdNummerInFA = GetPalettenTan(conn, trans, $"{"abaPalLfdNrFA:="}{palette.ProdAuftragNr}", manId, 1);
        }

        public static void CalcLfdNummerInAbfBeleg(IDbConnection conn, IDbTransaction trans, short manId, PaletteItem palette, int belId, short erfassungsart)
        {
            if (palette.LfdNummerInAbfBeleg != 0)            
                return;
            
            // One counter per capture type and document: capture type 2 and document 500 give the
            // key "abaPalLfdNrAbfBeleg::2:=500".
            palette.LfdNummerInAbfBeleg = GetPalettenTan(conn, trans, $"{"abaPalLfdNrAbfBeleg"}::{erfassungsart}:={belId}", manId, 1);
        }
        
    }


}
