/*
 * Data holder that SqlTableInstruction ties to abaSysStrings, with four Key-marked values: app,
 * id, Language and resource. The text itself is held in String.
 */
using System;
using System.Net.Http;
using Newtonsoft.Json;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaSysStrings")]
    public class SysStringsItem
    {
        [Key]
        public string app { get; set; }

        [Key]
        public int id { get; set; }

        [Key]
        public string Language { get; set; }

        [Key]
        public string resource { get; set; }

        public string String { get; set; }

        public SysStringsItem Clone()
        {
            return (SysStringsItem)MemberwiseClone();
        }
    }
}
