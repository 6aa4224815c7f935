/*
 * Holds one abaDruckJob header row and hands out 1, 2, 3 and so on through GetNextId, using a
 * counter kept only inside the instance.
 */
using System;
using belnetor.Shared.FromSage;
using Dapper;

//+: DruckJobItem
namespace belnetor.Shared.Data
{
    //+: /tabelle: abaDruckJob

    //+: DruckJobItem
    public class DruckJobItem
    {
        [SqlIgnoreProperty]
        public int Id {get; set;}
        public short Mandant {get; set;}
        public string Benutzer {get; set;}
        public DateTime? Datum {get; set; }

        private int _idCounter = 0;
        [SqlIgnoreProperty]
        public int GetNextId()
        {
            _idCounter++;
            return _idCounter;
        }
    }
}
