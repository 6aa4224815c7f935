using System;
using System.Linq;

namespace belnetor.Mde.Next
{
    /// <summary>
    /// Stellt eine Reihe von Methoden zum erzeugen von
    /// zufälligen Daten und Strukturen zur Verfügung.
    /// </summary>
    public static class TestData
    {
        /// <summary>
        /// Erzeugt eine zufällige ID.
        /// </summary>
        public static string Id(Func<string, bool> validate, int min = 8, int max = 16)
        {
            string GenerateId()
            {
                // Each attempt seeds a new Random from the clock, so retries within one tick can
                // repeat the same rejected ID.
                var rand = new Random();

                // Random.Next excludes its upper bound, so the length runs from min to max - 1 (8
                // to 15 by default); min equal to max gives length min, and min greater than max
                // throws.
                return new string(Enumerable.Repeat(TestData.Alphabet, rand.Next(min, max))
                    .Select(s => s[rand.Next(s.Length)]).ToArray());
            }

            string id;

            // Loops until validate accepts; a validator that rejects every string never returns,
            // so callers must accept some IDs over Alphabet.
            do
            {
                id = GenerateId();
            }
            while (!validate(id));

            return id;
        }

        /// <summary>
        /// Erzeugt einen, nach gängigen Konventionen gültigen
        /// Vornamen.
        /// </summary>
        public static string FirstName() => TestData.First[new Random().Next(TestData.First.Length)];

        /// <summary>
        /// Erzeugt einen, nach gängigen Konventionen gültigen
        /// Nachnamen.
        /// </summary>
        public static string LastName() => TestData.Last[new Random().Next(TestData.Last.Length)];

        /// <summary>
        /// Erzeugt einen Ausweis.
        /// </summary>
        public static byte[] Badge()
        {
            var rds = new byte[32];

            // A fresh Random per call; two badges made in quick succession may share a seed and
            // hold identical bytes.
            new Random().NextBytes(rds);

            return rds;
        }

        /// <summary>
        /// Alphabet zur Generierung einer zufälligen ID.
        /// </summary>
        public static char[] Alphabet = new []
        {
            'A', 'E', 'I', 'M', 'Q', 'U', 'Y',
            'B', 'F', 'J', 'N', 'R', 'V', 'Z',
            'C', 'G', 'K', 'O', 'S', 'W', '2',
            'D', 'H', 'L', 'P', 'T', 'X', '4',
        };

        /// <summary>
        /// Liste der Vornamen.
        /// </summary>
        public static string[] First = new []
        {
            "Julian", "Justus", "Fabian", "Ben", "Paul", "Mia", "Anna", "Emma", "Julia", "Marie", "Lydia", "Frederik",
            "Lara", "Lea", "Mathilda", "Mila", "Johann", "Franz",
        };
        
        /// <summary>
        /// Liste der Nachnamen.
        /// </summary>
        public static string[] Last = new []
        {
            "Alber", "Alvarez", "Barnes", "Bauer", "Klein", "Braun", "Weiss", "Musterman",
        };
    }
}
