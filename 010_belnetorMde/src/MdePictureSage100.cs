namespace belnetor.Mde
{
    /// <summary>
    /// hier wieder eine editierte Klasse der bestehenden MdePicture, um der MDE.NET nicht unnötig zu ändern
    /// und die Bilder als Thumbnail persistent in den SQL Server abzubilden fuer z.B. einen BarcodeProzess-Einsatz
    /// im Portal/MDE
    /// </summary>
    public class MdePictureSage100
    {
		public int Id { get; set; }
	    public short Mandant { get; set; } 
	    public int MdeBildId { get; set; }
	    /// <summary>Sonst wird kein Feld angelegt, wenn man keinen Wert angibt.</summary>
	    public MdeBildVerursacherTyp? Verursachertyp { get; set; } 
	    public int VerursacherId { get; set; }
	    /// <summary>
	    /// Together with VerursacherId and Verursachertyp this identifies which record the picture
	    /// belongs to.
	    /// </summary>
	    public int VerursacherSubId { get; set; } // kann 0 ohne Subbeleg oder z.B. <PosId><Seriennummer> sein
	    public byte[] Bild { get; set; }
		public MdeBildTyp BildTyp { get; set; }
		public string BildText { get; set; }
	}
}
