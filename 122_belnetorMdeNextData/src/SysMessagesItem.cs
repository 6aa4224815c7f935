/*
 * Data holder that SqlTableInstruction ties to abaSysMessages. It is keyed by app, ID and
 * Language, and holds a message text with optional Type, Icon and Default values.
 */
using System;
using System.Net.Http;
using Newtonsoft.Json;
using belnetor.Extensions.Http;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaSysMessages")]
    public class SysMessagesItem
    {
        [Key]
        public string app { get; set; }

        [Key]
        public int ID { get; set; }

        [Key]
        public string Language { get; set; }

        public string Message { get; set; }

        public int? Type { get; set; }

        public int? Icon { get; set; }

        /// <summary>
        /// All three numbers are nullable, so null means unset rather than 0.
        /// </summary>
        public int? Default { get; set; }

        public SysMessagesItem Clone()
        {
            return (SysMessagesItem)MemberwiseClone();
        }
    }
}
