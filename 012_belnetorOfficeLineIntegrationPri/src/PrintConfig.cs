/*
 * Holds one print job's settings for a client: printer, report, quantity, preview flag and
 * language. Language is resolved lazily: on first read, a null or whitespace value is replaced by
 * the language from the client's all-users properties and then kept. Clone copies the settings
 * through the public getters, so cloning also triggers that fallback on the source instance.
 */
using Renlarex.OfficeLine.Engine;

namespace belnetor.OfficeLine.Integration.Print
{
    public class PrintConfig
    {
        #region Public Properties

        public  string Printer
        {
            get { return _printer; }
            set { _printer = value; }
        }

        public  string Report
        {
            get { return _report; }
            set { _report = value; }
        }

        public short Quantity
        {
            get { return _quantity; }
            set { _quantity = value; }
        }

        public  bool Preview
        {
            get { return _preview; }
            set { _preview = value; }
        }

        public  string Language
        {
            get {
                // An empty or whitespace-only value, including one set explicitly, is treated as
                // unset and replaced.
                if (string.IsNullOrWhiteSpace (_language))
                {
                    _language = _man.PropertyManager.PropertiesAllUsers.Sprache;
                }

                return _language;
            }
            set { _language = value; }
        }

        #endregion
        private readonly Mandant _man;
        private  string _printer;
        private  string _report;
        private  short _quantity;
        private  bool _preview;
        private string _language;

        public PrintConfig(Mandant man, string printer, string report, short quantity, bool preview)
        {
            _man = man;
            _printer = printer;
            _report = report;
            _quantity = quantity;
            _preview = preview;
        }

        public PrintConfig Clone()
        {
            var config = new PrintConfig (_man, Printer, Report, Quantity, Preview);
            config.Language = Language;
            return config;
        }
    }
}
