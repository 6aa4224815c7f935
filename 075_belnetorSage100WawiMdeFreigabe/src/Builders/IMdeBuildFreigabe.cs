/*
 * Declares what a release builder offers: it is set up with a Mandant and a config, runs release,
 * validation or deletion for one MdeFreigabeKey, and prints. Callers read results through Errors
 * and FreigabeBelege, and GetPrintKeys returns lists of string keys grouped under a string.
 */
using belnetor.Sage100.Wawi.Mde.Freigabe;
using belnetor.Mde;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System.Collections.Generic;
using belnetor.OfficeLine.Wawi.MDE;

namespace belnetor.Sage100.Wawi.Mde.Freigabe.Builders
{
    public interface IMdeBuildFreigabe
    {
        void Initialize(Mandant man, MdeBuildFreigabeConfig mdeBuildFreigabeConfig);
        void BelegFreigabe(MdeFreigabeKey mdeFreigabeKey);
        void BelegFreigabeValidate(MdeFreigabeKey mdeFreigabeKey);
        void BelegFreigabeDelete(MdeFreigabeKey mdeFreigabeKey);
        void Print();

        Mandant Mandant
        {
            get;
        }

        ApplicationStateInfo Errors
        {
            get;
        }

        MdeBuildFreigabeConfig MdeBuildFreigabeConfig
        {
            get;
        }

        List<belnetor.OfficeLine.Wawi.MDE.MdeBeleg> FreigabeBelege
        {
            get;
        }

        Dictionary<string, List<string>> GetPrintKeys();
    }
}
