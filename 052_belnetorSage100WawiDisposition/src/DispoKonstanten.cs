/*
 * Constants of the disposition module: enums for production order handling and for what a document
 * split produces. It also holds the licence software ids, their application names and the version
 * revision used in licence calls.
 */
namespace belnetor.Sage100.Wawi.Disposition
{
    public static class DispoKonstanten
    {
		#region Security

		public enum FertigungsauftragModus
        {
            FertigungsauftragErstellen = 0,
            FertigungsauftragAendern = 1
        }

        public enum FertigungsauftragAendernModus
        {
            FertigungsauftragMengeSummieren = 0,
            FertigungsauftragMengeErsetzen = 1
        }

        /// <summary>
        /// What a document split (053 BelegAufteilen, its Erfassungsart) creates: documents or planning-stack entries.
        /// </summary>
        public enum ExecutionType
        {
            ErzeugeBelege = 0,
            ErzeugeDispostapeleintraege = 1
        }

        public struct Security
        {
            public struct SecurityAppNames
            {
                public const string ErweiterteBestelldisposition = "Erweiterte Bestelldisposition";
                public const string ErweiterteBestelldispositionPps = "Erweiterte Bestelldisposition mit PPS";
                public const string DispositionRahmenvertrag = "Disposition Rahmenvertrag";
            }

            /// <summary>
            /// The numbers are cast to short and passed as software ids in licence calls; aliases
            /// share those numbers, so SecurityHelper's switches resolve them to the same
            /// application name.
            /// </summary>
            public enum SecurityApps
            {
                Unknown = 0,
                ErweiterteBestelldisposition = 86,
                ErweiterteBestelldispositionPps = 98,
                DispositionRahmenvertrag = 5,
                // names the RealTimeData plug-in (053) uses for the same licences
                RPW_Dispo = ErweiterteBestelldisposition,
                Disposition = ErweiterteBestelldisposition,
                Einkaufsbeleg = ErweiterteBestelldisposition,
                ProduktionsauftraegeErstellen = ErweiterteBestelldispositionPps,
                Rahmenvertrag = DispositionRahmenvertrag
            }

            /// <summary>
            /// Passed as the version revision with every licence call in SecurityHelper.
            /// </summary>
            public const short SecVersionRevision = 1;


        }
		#endregion
    }
}
