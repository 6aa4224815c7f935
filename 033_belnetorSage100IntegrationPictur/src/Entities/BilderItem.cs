namespace belnetor.Sage100.Integration.Picture.Entities
{
    /// <summary>
    /// One picture of the viewer: id, the text shown with it and the image bytes.
    /// </summary>
    public class BilderItem
    {
        public int ID { get; set; }
        public string Information { get; set; }
        public byte[] Picture { get; set; }
    }
}
