using System.Collections.Generic;

namespace belnetor.MdeNext.Server.Items
{
    /// <summary>
    /// Settings of the release board, section "UserPreDefinedList" of appsettings.json.
    /// </summary>
    public class UserPreDefinedList
    {
        public string Name { get; set; }
        /// <summary>
        /// View or table the rows are read from.
        /// </summary>
        public string Datasource { get; set; }
        /// <summary>
        /// Text of the ORDER BY clause.
        /// </summary>
        public string SortingParams { get; set; }
        /// <summary>
        /// Refresh interval in seconds; "0" switches the refresh off.
        /// </summary>
        public string RefreshingTimer { get; set; }
        /// <summary>
        /// "grid" or "table".
        /// </summary>
        public string Template { get; set; }
        public int GridFontSize { get; set; }
        public int TableFontSize { get; set; }
        /// <summary>
        /// Column settings of the table view, one per field "Field1" to "Field10".
        /// </summary>
        public List<FieldStyle> TemplateStyleTable { get; set; } = new List<FieldStyle>();
    }
}
