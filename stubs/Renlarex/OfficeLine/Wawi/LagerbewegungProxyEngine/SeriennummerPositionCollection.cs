// Stand-in for the Renlarex host: the serial numbers the stock assistant withdraws or adds (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
using System.Collections.Generic;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class SeriennummerPositionCollection : List<SeriennummerPosition>
    {
        /// <summary>Adds the serial number on the place with its stock row; its timestamp (bag) goes with it.</summary>
        public SeriennummerPosition Add(SeriennummernEintrag seriennummer, int platzHandle, string kurzbezeichnung, int bestandsHandle)
        {
            var position = new SeriennummerPosition { Seriennummer = seriennummer.Seriennummer, PlatzHandle = platzHandle, Kurzbezeichnung = kurzbezeichnung, BestandsHandle = bestandsHandle };
            if (seriennummer.Bag.ExistParameter("Timestamp")) position.Bag.StringValues["Timestamp"] = seriennummer.Bag.StringValues["Timestamp"];
            Add(position);
            return position;
        }
    }
}
