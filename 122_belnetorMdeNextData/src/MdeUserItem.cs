/*
 * Data holder that SqlTableInstruction ties to abaMdeUser, keyed by UserName. Properties marked
 * SqlIgnoreProperty derive login behaviour from the stored fields. IstWartung turns auto-login
 * off, and AutoAbmeldungModus decides whether AutoAbmeldungMinutes applies.
 */
using belnetor.Extensions.Data;
using System.Collections.Generic;
using belnetor.Extensions.Http;
using System.Net.Http;
using Newtonsoft.Json;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeUser")]
    public class MdeUserItem
    {
        [Key]
        public string UserName { get; set; }

        public string Description { get; set; }

        public string EMail { get; set; }

        public string Password { get; set; }

        public string Mitarbeiternummer { get; set; }

        public string Kartennummer { get; set; }

        public short? AutoAnmeldungModus { get; set; }

        public short? Handmodus { get; set; }

        public string Sprache { get; set; }

        public short? Geschaeftsjahr { get; set; }

        public string Standort { get; set; }

        public short Aktiv { get; set; }

        public short? IstWartung { get; set; }

        public AutoAnmeldungModusEnum AutoAbmeldungModus { get; set; }

        public short AutoAbmeldungMinutes { get; set; }

        /// <summary>
        /// Any nonzero IstWartung reads true; null reads false, because GetValueOrDefault returns
        /// 0.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IstWartungBool { get => IstWartung.GetValueOrDefault() != 0; }

        /// <summary>
        /// True only when AutoAnmeldungModus is nonzero and IstWartung is null or 0. For example,
        /// Modus 1 with IstWartung -1 gives false.
        /// </summary>
        [SqlIgnoreProperty]
        public bool AutoAnmeldung { get => AutoAnmeldungModus.GetValueOrDefault() != 0 && IstWartung.GetValueOrDefault() == 0; }

        /// <summary>
        /// This is a plain flag with no logic here, so whoever loads the user must set it.
        /// </summary>
        [SqlIgnoreProperty]
        public bool LoadedByKartennummer { get; set; }

        [SqlIgnoreProperty]
        public string Arbeitsplatz { get; set; }

        /// <summary>
        /// Reports 0 whenever AutoAbmeldungModus equals the enum's zero value, whatever minutes are
        /// stored. For example, mode 0 with 15 minutes gives 0, and any other mode with 15 gives
        /// 15.
        /// </summary>
        [SqlIgnoreProperty]
        public short LogOffMinutes { get => AutoAbmeldungModus == 0 ? (short)0 : AutoAbmeldungMinutes; }

        public MdeUserItem Clone()
        {
            return (MdeUserItem)this.MemberwiseClone();
        }
    }
}
