// Stand-in for the Renlarex host: the accounting task "booking import from a file" (Renlarex.OfficeLine.Pelriro.Services.Buchungsimport,
// assembly Renlarex.OfficeLine.Pelriro.Services), with the settings the caller gives it before the host runs it.
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Pelriro.Services
{
    public class Buchungsimport : TaskBase
    {
        public string FileName { get; set; }
        public string TemplateTitle { get; set; }
        public int Periode { get; set; }
        public int Journal { get; set; }
        public DateTime Buchungsdatum { get; set; }
        public bool BuchungenExecute { get; set; }
    }
}
