/*
 * Holds the PPS feedback type codes as short constants with values 1 to 8; each value is unique
 * within PpsRueckmeldungsTyp.
 */
namespace belnetor.MdeNext.Data
{
    public class Constants
    {
        public class PpsRueckmeldungsTyp
        {
            public const short RueckmeldungsTypArbeitsplatz = 1;
            public const short RueckmeldungsTypMaterial = 2;
            public const short RueckmeldungsTypKosten = 3;
            public const short RueckmeldungsTypFremdfertigung = 4;
            public const short RueckmeldungsTypStillStand = 5;
            public const short RueckmeldungsTypFertigmeldung = 6;
            public const short RueckmeldungsTypVerschnitt = 7;
            public const short RueckmeldungsTypWerkzeug = 8;
        }
    }
}
