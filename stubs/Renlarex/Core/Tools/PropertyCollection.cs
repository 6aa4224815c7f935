// Stand-in for the Renlarex host: the company settings valid for all users (PropertyManager.PropertiesAllUsers), read
// like PropertyManager.GetValue from KHKMandanten.
namespace Renlarex.Core.Tools
{
    public class PropertyCollection
    {
        private readonly PropertyManager _manager;
        public PropertyCollection(PropertyManager manager) { _manager = manager; }

        public int GetInt32(int id) => ConversionHelper.ToInt32(_manager.GetValue(id));
        public int GetInt(int id) => ConversionHelper.ToInt32(_manager.GetValue(id));
        public bool GetBoolean(int id) => ConversionHelper.ToBoolean(_manager.GetValue(id));
        public string GetString(int id) => ConversionHelper.ToString(_manager.GetValue(id));
    }
}
