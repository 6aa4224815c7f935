/*
 * Holds one text in plain, HTML and RTF form.
 */
namespace belnetor.Sage100.Integration;

public class SageTextItem
{
    public string Text { get; set; }
    public string TextHTML { get; set; }
    public string TextRTF { get; set; }
}
