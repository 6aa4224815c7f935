/*
 * Data holder that SqlTableInstruction ties to USysClassFields and keys by Class and Field. It
 * describes one field's type, size, flags, combo-box settings and layout. Four flags are shorts in
 * which -1 means true, each with a bool twin marked SqlIgnoreProperty.
 */
using System;
using System.Net.Http;
using Newtonsoft.Json;
using belnetor.Extensions.Http;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("USysClassFields")]
    public class USysClassFieldsItem
    {
        [Key]
        public string Class { get; set; }

        [Key]
        public string Field { get; set; }

        public string Description { get; set; }

        public short? Type { get; set; }

        public int? Size { get; set; }

        public short Locked { get; set; }

        /// <summary>
        /// True only for exactly -1, so a stored 1 reads false. The setter writes -1 or 0, and the
        /// Readonly, Nullable and ComboBoxLimitToList twins below work the same way.
        /// </summary>
        [SqlIgnoreProperty]
        public bool LockedBool { get { return this.Locked == -1; } set { if (value) this.Locked = -1; else this.Locked = 0; } }

        public short Readonly { get; set; }

        [SqlIgnoreProperty]
        public bool ReadonlyBool { get { return this.Readonly == -1; } set { if (value) this.Readonly = -1; else this.Readonly = 0; } }

        public short Nullable { get; set; }

        [SqlIgnoreProperty]
        public bool NullableBool { get { return this.Nullable == -1; } set { if (value) this.Nullable = -1; else this.Nullable = 0; } }

        /// <summary>
        /// Nullable and without a bool twin, unlike ComboBoxLimitToList, which is a plain short.
        /// </summary>
        public short? ComboBoxMode { get; set; }

        public string ComboBoxSource { get; set; }

        public short ComboBoxLimitToList { get; set; }

        [SqlIgnoreProperty]
        public bool ComboBoxLimitToListBool { get { return this.ComboBoxLimitToList == -1; } set { if (value) this.ComboBoxLimitToList = -1; else this.ComboBoxLimitToList = 0; } }

        /// <summary>
        /// Every layout value is a nullable short, so each is unset when null and cannot exceed
        /// 32767.
        /// </summary>
        public short? LayoutTab { get; set; }

        public short? LayoutLeft { get; set; }

        public short? LayoutTop { get; set; }

        public short? LayoutWidthLabel { get; set; }

        public short? LayoutWidthField { get; set; }

        public short? LayoutHeightField { get; set; }

        public USysClassFieldsItem Clone()
        {
            return (USysClassFieldsItem)this.MemberwiseClone();
        }
    }
}
