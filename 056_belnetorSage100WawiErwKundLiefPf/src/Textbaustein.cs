/*
 * Holds one text block in plain, HTML and RTF form, fixed at construction; Clone returns a new
 * instance with the same three strings.
 */
namespace belnetor.Sage100.Wawi.ErwKundLiefPflege
{
    public class Textbaustein
    {
        private readonly string _text;
        private readonly string _textHtml;
        private readonly string _textRtf;

        public Textbaustein(string text, string textHtml, string textRtf)
        {
            _text = text;
            _textHtml = textHtml;
            _textRtf = textRtf;
        }

        public string Text => _text;

        public string TextHtml => _textHtml;

        public string TextRtf => _textRtf;

        public Textbaustein Clone()
        {
            return new Textbaustein(_text, _textHtml, _textRtf);
        }
    }
}
