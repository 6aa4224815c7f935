namespace belnetor.MdeNext.Server.Items
{
    /// <summary>
    /// Column settings of one field of the release board's table view.
    /// </summary>
    public class FieldStyle
    {
        /// <summary>
        /// "Field1" to "Field10".
        /// </summary>
        public string Name { get; set; }
        public string Headline { get; set; }
        public bool Filterable { get; set; }
        public bool Sortable { get; set; }
        public bool Hidden { get; set; }
    }
}
