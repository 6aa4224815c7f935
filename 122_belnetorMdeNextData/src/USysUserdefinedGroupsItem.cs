/*
 * Data holder that SqlTableInstruction ties to USysUserdefinedGroups. It is keyed by the integer
 * ID and holds a Property string with an optional Type.
 */
using System;
using System.Net.Http;
using Newtonsoft.Json;
using belnetor.Extensions.Http;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("USysUserdefinedGroups")]
    public class USysUserdefinedGroupsItem
    {
        [Key]
        public int ID { get; set; }

        public string Property { get; set; }

        public short? Type { get; set; }

        public USysUserdefinedGroupsItem Clone()
        {
            return (USysUserdefinedGroupsItem)this.MemberwiseClone();
        }
    }
}
