/*
 * Holds a row of abaMdeBelegartenMessages keyed by ID and Belegkennzeichen, with Type, Icon and
 * Default numbers and an optional Property.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBelegartenMessages")]
    public class MdeBelegartenMessagesItem
    {
        [Key]
        public int ID { get; set; }
        [Key]
        public string Belegkennzeichen { get; set; }
        public short Type { get; set; }
        public short Icon { get; set; }
        public int Default { get; set; }
        public int? Property { get; set; }

        /// <summary>
        /// Shallow copy; all members are values or strings.
        /// </summary>
        public MdeBelegartenMessagesItem Clone() => (MdeBelegartenMessagesItem)MemberwiseClone();
    }
}
