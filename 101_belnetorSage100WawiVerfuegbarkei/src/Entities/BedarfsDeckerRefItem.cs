/*
 * Describes what covers a document position's demand (a disposition stack entry, a production
 * order or an order position) with its quantity, date and Uuid, and whether it has disposition
 * effect. SetMode sets the mode and derives MitDispoWirkung from it, while assigning Mode directly
 * leaves MitDispoWirkung unchanged.
 */
using System;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Entities
{
    public class BedarfsDeckerRefItem
    {
        public Enums.BedarfsdeckerModus Mode
        {
            get
            { return _mode; }
            set
            { _mode = value; }
        }
        Enums.BedarfsdeckerModus _mode;
        bool _mitDispoWirkung;
        public bool MitDispoWirkung
        {
            get { return _mitDispoWirkung; }
            set { _mitDispoWirkung = value; }
        }

        public string DispoStapelkennung;
        public DispositionStapeltyp DispoStapelTyp;
        public int DispoStapelPosId;

        public string Uuid;

        public int BelPosId;
        public int BelPosIdEinkauf;
        public int FaBelId;
        public decimal MengeBasis;
        public DateTime Liefertermin;
        public BedarfsDeckerRefItem()
        { }

        /// <summary>
        /// Both stack modes give false. Fertigungsauftrag asks PpsData whether FaBelId is
        /// eingelastet, but keeps true when FaBelId is 0, so FaBelId must be set before this call.
        /// Every other mode gives true.
        /// </summary>
        public void SetMode(Mandant man, Enums.BedarfsdeckerModus mode)
        {
            _mode = mode;
            _mitDispoWirkung = true;

            if(_mode == Enums.BedarfsdeckerModus.DispoStapelEinkauf ||_mode == Enums.BedarfsdeckerModus.DispoStapelProduktion)
                _mitDispoWirkung = false;
            else if(_mode == Enums.BedarfsdeckerModus.Fertigungsauftrag)
            {
                if (FaBelId == 0)
                    return;

                _mitDispoWirkung = PpsData.IstBelegEingelastet(man, FaBelId);
            }
            else if(_mode == Enums.BedarfsdeckerModus.Bestellung)
                _mitDispoWirkung = true;
        }
    }
}
