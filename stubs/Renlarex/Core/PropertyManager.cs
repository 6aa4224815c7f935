// Stand-in for the Renlarex host: company settings (PropertyManager), read from KHKMandanten
// (Mandant, Eigenschaft, Jahr 0, PartnerId '*').
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.Core.Tools
{
    public class PropertyManager
    {
        private readonly Mandant _man;
        public PropertyManager(Mandant man) { _man = man; }

        /// <summary>The company settings that hold for every user.</summary>
        public MandantProperties PropertiesAllUsers => _all ?? (_all = new MandantProperties(this));
        private MandantProperties _all;

        public object GetValue(int id)
        {
            using (var cmd = _man.MainDevice.GenericConnection.Connection.CreateCommand())
            {
                cmd.Transaction = (System.Data.Common.DbTransaction)_man.MainDevice.GenericConnection.Transaction;
                cmd.CommandText = "SELECT TOP 1 Wert FROM KHKMandanten WHERE Mandant = @m AND Eigenschaft = @e AND Jahr = 0 AND PartnerId = '*'";
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "m", _man.Id);
                Renlarex.OfficeLine.Data.GenericDevice.AddParameter(cmd, "e", id);
                var v = cmd.ExecuteScalar();
                return v is DBNull ? null : v;
            }
        }

        public object GetValue(int id, bool allUsers) => GetValue(id);
        // the labels' RealTimeData (063) passes the id as a long
        public object GetValue(long id) => GetValue((int)id);
        /// <summary>Drops the cached settings of the binding; the stand-in caches none (every read goes to the database).</summary>
        public void Reset(Renlarex.OfficeLine.Engine.StatusBinding binding) { }
        public object GetValue(int id, object defaultValue) => GetValue(id) ?? defaultValue;
        public object GetValue(int id, bool allUsers, bool noCache) => GetValue(id);

        public string GetStringValue(int id) => ConversionHelper.ToString(GetValue(id));
        public short GetShortValue(int id) => ConversionHelper.ToInt16(GetValue(id));
        public int GetIntValue(int id) => ConversionHelper.ToInt32(GetValue(id));
        public bool GetBoolValue(int id) => ConversionHelper.ToBoolean(GetValue(id));
    }
}
