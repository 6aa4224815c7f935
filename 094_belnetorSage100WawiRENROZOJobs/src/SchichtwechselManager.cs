using System;
using belnetor.RENROZO;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Print;
using belnetor.Shared.Data;
using Dapper;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;

namespace belnetor.Sage100.Wawi.RENROZO.Jobs
{
    /// <summary>
    /// The shift change due at Datum: the shift plan valid then (abaSchichtwechsel) names by its
    /// rhythm the shift starting last before Datum; when the running shift (abaProduktionSchichten)
    /// began before that time (less the plan's tolerance), the next shift is started there.
    /// Print prints the handover document of the ended shift when the plan asks for it.
    /// </summary>
    public class SchichtwechselManager
    {
        public Mandant Mandant { get; }
        public DateTime Datum { get; }
        public string Report { get; private set; }
        public SchichtwechselItem SchichtwechselItem { get; private set; }
        public ProduktionSchichtItem SchichtItemNext { get; private set; }
        public ProduktionSchichtItem SchichtItemCurrent { get; private set; }
        private SchichtwechselRhythmusItem _rhythmus;

        public SchichtwechselManager(Mandant man, DateTime datum)
        {
            Mandant = man;
            Datum = datum;
        }

        public void SetReport(string report) => Report = report;

        public void Prepare()
        {
            var conn = Mandant.MainDevice.RealConnection();
            var trans = Mandant.MainDevice.RealTransaction();
            SchichtwechselItem = SchichtwechselData.Get(conn, trans, Mandant.Id, Datum);
            _rhythmus = SchichtwechselItem?.GetActuallyRhythmusItem(Datum);
            if (_rhythmus == null) return;
            SchichtItemCurrent = ProduktionSchichtData.Get(conn, trans, Mandant.Id, Datum);
            if (SchichtItemCurrent != null && SchichtItemCurrent.Beginn >= _rhythmus.UhrzeitToleranzNegate) return;
            SchichtItemNext = new ProduktionSchichtItem
            {
                Mandant = Mandant.Id,
                Schichtnummer = _rhythmus.Schichtnummer,
                SchichtArt = _rhythmus.SchichtArt,
                Beginn = _rhythmus.Uhrzeit,
                Bearbeiter = Mandant.Benutzer.Name
            };
        }

        public void Execute()
        {
            if (SchichtItemNext == null) return;
            var conn = Mandant.MainDevice.RealConnection();
            var trans = Mandant.MainDevice.RealTransaction();
            SchichtItemNext.SchichtID = Mandant.MainDevice.GetAbaTan(Mandant.Id, null, ProduktionSchichtData.ProduktionSchichtTan);
            ProduktionSchichtData.Save(conn, trans, SchichtItemNext);
            conn.Execute("update abaSchichtwechselRhythmus set LetzterWechsel = @Datum where Mandant = @Mandant and SchichtwechselID = @SchichtwechselID " +
                "and Schichtnummer = @Schichtnummer and SchichtArt = @SchichtArt",
                new { Datum, Mandant = Mandant.Id, _rhythmus.SchichtwechselID, _rhythmus.Schichtnummer, _rhythmus.SchichtArt }, trans);
        }

        /// <summary>The handover document of the ended shift (report of the job, printer of the plan).</summary>
        public void Print()
        {
            if (SchichtItemNext == null || SchichtItemCurrent == null || !SchichtwechselItem.MitUebergabebeleg.GetValueOrDefault() || string.IsNullOrWhiteSpace(Report)) return;
            var np = new NamedParameters();
            np.Add(new NamedParameter { Name = "rpSchichtIDVon", DataType = DataTypeSimple.Int32, Value = SchichtItemCurrent.SchichtID.ToString() });
            np.Add(new NamedParameter { Name = "rpSchichtIDBis", DataType = DataTypeSimple.Int32, Value = SchichtItemCurrent.SchichtID.ToString() });
            new PrintEngine().PrintReport(Mandant, new DruckConfig { Report = Report, Printer = SchichtwechselItem.UebergabebelegDrucker }, np);
        }
    }
}
