namespace belnetor.MdeNext.Server.Items
{
    /// <summary>
    /// One row of the release board's data source (view or table named in "UserPreDefinedList").
    /// </summary>
    public class MdeBelegViewItem
    {
        private string _farbeIdHex;

        public string Gruppe { get; set; }
        public string Feld1 { get; set; }
        public string Feld2 { get; set; }
        public string Feld3 { get; set; }
        public string Feld4 { get; set; }
        public string Feld5 { get; set; }
        public string Feld6 { get; set; }
        public string Feld7 { get; set; }
        public string Feld8 { get; set; }
        public string Feld9 { get; set; }
        public string Feld10 { get; set; }
        /// <summary>
        /// Blank or null values read back as "Transparent", so the getter never returns null.
        /// </summary>
        public string FarbeIdHex { get => string.IsNullOrWhiteSpace(_farbeIdHex) ? "Transparent" : _farbeIdHex; set => _farbeIdHex = value; }
        /// <summary>
        /// Empty cell content of the colour column; the colour itself comes from the cell style.
        /// </summary>
        public string FarbeIdNullValue => string.Empty;
    }
}
