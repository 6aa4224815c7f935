/*
 * Holds the parameters of an MDE Freigabe: lists of document and position IDs, target document
 * kennzeichen and user, a date and a base quantity. ToParameterString renders only Erfassungsart
 * and BelIdList.
 */
using System;

using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Mde
{
    public class MdeFreigabeKey
    {
        public string BatchID { get; set; }
        public Int16 Erfassungsart { get; set; }
        public string BelIdList { get; set; }
        public string Belegkennzeichen { get; set; }
        public string MdeBelegkennzeichenDestination { get; set; }
        public string MdeUserDestination { get; set; }
        public string BelPosIdList { get; set; }
        public DateTime Liefertermin { get; set; }
        public decimal MengeBasis { get; set; }

        public string ToParameterString()
        {
            return String.Format("Erfassungsart:={0}; BelIdList:={1}", Erfassungsart, BelIdList);
        }


    }

}
