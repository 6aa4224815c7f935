// Own interface of the Konsilager engines (used by KonsiBuildFactory and 070, declared nowhere in the first commit).
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.KonsiLager.GarritixHandler
{
    public interface IKonsiGarritixHandlerEngine : IDisposable
    {
        void Initialize(Mandant man, Beleg beleg, ApplicationStateInfo errors, bool silent, bool garritixSupportsCancel);
        void Prepare();
        void Execute();
        bool Cancel { get; set; }
        ApplicationStateInfo Errors { get; }
    }
}
