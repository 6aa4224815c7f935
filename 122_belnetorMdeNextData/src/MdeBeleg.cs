using belnetor.Extensions.Data;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Entspricht dem Beleg des jeweiligen Mitarbeiters
    /// </summary>
    [SqlTableInstruction("abaMdeBelege", "MDE-Beleg")]
    public class MdeBeleg : UserDefinedFieldEntityBase
    {
        public MdeBeleg() { }
        /// <summary>
        /// Fixed class name under which the user-defined fields of this entity are looked up; it
        /// matches the display name given in the table attribute.
        /// </summary>
        public override string UserDefinedFieldsClassName
        {
            get
            {
                return "MDE-Beleg";
            }
        }

        /// <summary>
        /// Marked as ignored, so it is not mapped to a table column.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IsVirtuell { get; set; }

        [SqlIgnoreProperty]
        public string BelegnummerELBELOR { get; set; }
        
        private string _machineId;

        /// <summary>
        /// Mandant
        /// </summary>
        [Key]
        public short Mandant { get; set; }

        /// <summary>
        /// Maschinenbezeichnung der MDE-Erfassungsmaschine, auf der der Beleg erfasst wurde
        /// </summary>
        [Key]
        public string MachineID
        {
            get => _machineId;
            set
            {
                _machineId = value;
                // Values longer than 50 characters are cut to the first 50; null, empty and
                // whitespace-only values are stored unchanged. Example: a 60-character machine
                // name keeps characters 0 to 49.
                if (!string.IsNullOrWhiteSpace(_machineId) && _machineId.Length > 50) _machineId = _machineId.Substring(0, 50);
            }
        }

        /// <summary>
        /// Sitzungsnummer auf der MDE-Erfassungsmaschine
        /// </summary>
        [Key]
        public int SessionID { get; set; }

        /// <summary>
        /// Interner Schlüssel
        /// </summary>
        [Key]
        public long MdeBelID { get; set; }

        /// <summary>
        /// MDE-Belegkennzeichen
        /// </summary>
        public string MdeBelegkennzeichen { get; set; }

        /// <summary>
        /// MDE-Belegart
        /// </summary>
        public string MdeBelegart { get; set; }

        /// <summary>
        /// Belegkennzeichen
        /// </summary>
        public string Belegkennzeichen { get; set; }

        /// <summary>
        /// Belegart
        /// </summary>
        public string Belegart { get; set; }

        /// <summary>
        /// Belegnummer des verarbeiteten Warenwirtschaftsbeleges. Wird vor der Weiterverarbeitung durch die Schnittstellenprozedur gefüllt
        /// </summary>
        public int? VorgangID { get; set; }

        /// <summary>
        /// Empfänger
        /// </summary>
        public string Empfaenger { get; set; }

        /// <summary>
        /// Belegdatum
        /// </summary>
        public DateTime? Belegdatum { get; set; }

        /// <summary>
        /// MDE-Benutzerkennzeichen, der den Beleg erfasst hat
        /// </summary>
        public string MdeErfasser { get; set; }

        /// <summary>
        /// ERP-Benutzerkennzeichen des Erfassers
        /// </summary>
        public string Bearbeiter { get; set; }

        /// <summary>
        /// Kostenstelle
        /// </summary>
        public string Kostenstelle { get; set; }

        /// <summary>
        /// Kostenträger
        /// </summary>
        public string Kostentraeger { get; set; }

        /// <summary>
        /// Status des Beleges
        /// </summary>
        public short? Status { get; set; }

        /// <summary>
        /// Benutzerkennzeichen des Benutzers, der den aktuellen Status gesetzt hat
        /// </summary>
        public string StatusBearbeiter { get; set; }

        /// <summary>
        /// Datum, an dem der aktuelle Status gesetzt wurde
        /// </summary>
        public DateTime? StatusDatum { get; set; }

        /// <summary>
        /// Referenznummer, ersetzt auf MDE-Ebene die veraltete Belegnummer
        /// </summary>
        public string Referenznummer { get; set; }

        /// <summary>
        /// Belegnummer des referenzierten Vorganges aus dem WaWi-System (kann Ursprungsbeleg für Nachschub, KommBeleg für Kommissionierung oder Zielbeleg für Umlagerung sein)
        /// </summary>
        public int? ReferenzBelID { get; set; }

        /// <summary>
        /// Adressnummer des Empfängers
        /// </summary>
        public string ReferenzA0Empfaenger { get; set; }

        /// <summary>
        /// Adressnummer des Rechnungsempfängers
        /// </summary>
        public int? ReferenzA1AdressNr { get; set; }

        /// <summary>
        /// Adressanrede, zu den zugehörigen Adressdaten (z.B. Herr, Frau) des Rechnungsempfängers
        /// </summary>
        public string A1Anrede { get; set; }

        /// <summary>
        /// Adressname 1, zu den zugehörigen Adressdaten des Rechnungsempfängers
        /// </summary>
        public string A1Name1 { get; set; }

        /// <summary>
        /// Adressname 2, zu den zugehörigen Adressdaten des Rechnungsempfängers
        /// </summary>
        public string A1Name2 { get; set; }

        /// <summary>
        /// Adresszusatz, zu den zugehörigen Adressdaten des Rechnungsempfängers
        /// </summary>
        public string A1Zusatz { get; set; }

        /// <summary>
        /// Strasse, zu den zugehörigen Adressdaten des Rechnungsempfängers
        /// </summary>
        public string A1Strasse { get; set; }

        /// <summary>
        /// PLZ, zu den zugehörigen Adressdaten des Rechnungsempfängers
        /// </summary>
        public string A1PLZ { get; set; }

        /// <summary>
        /// Ort, zu den zugehörigen Adressdaten des Rechnungsempfängers
        /// </summary>
        public string A1Ort { get; set; }

        /// <summary>
        /// Ländercode (ISO-3166-1)
        /// </summary>
        public string A1Land { get; set; }

        /// <summary>
        /// Versandart aus den Vorgabedaten des Referenzbeleges, wird aus dem Versandartenkennzeichen bzw. der Versandart-ID des Vorganges in die benutzerdefinierte Versandart umgesetzt mittels Schnittstellenprozedur (dparMDE.Schnittstelle.Belege_002)
        /// </summary>
        public string Versandart { get; set; }

        /// <summary>
        /// Lieferbedingung des Referenzbeleges im MDE-Format
        /// </summary>
        public string Lieferbedingung { get; set; }

        /// <summary>
        /// Belegnummer des zugeordneten Kommissionierungsbeleges in ELBELOR-Plus zur Abbildung des Verbraucherprinzips bei Batch-Kommissionierung
        /// </summary>
        public int? BelIdELBELOR { get; set; }

        /// <summary>
        /// Gibt an, ob es sich bei diesem Beleg um einen Artikelbeleg (0) oder um einen Sollbeleg (-1) handelt.
        /// Ist ein Sollbeleg, wird dieser gegen einen ankommenden Artikelbeleg geprüft!
        /// </summary>
        public short IstSollBeleg { get; set; }

        /// <summary>
        /// Boolean view of IstSollBeleg: true only for -1. Any stored value other than -1 reads as
        /// false, and writing false always stores 0.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IstSollBelegBool
        {
            get
            {
                return IstSollBeleg == -1;
            }
            set
            {
                if (value) IstSollBeleg = -1; else IstSollBeleg = 0;
            }
        }

        [SqlIgnoreProperty]
        public IEnumerable<NextSollPositionItem> SollPositionenRouteSuggestion { get; set; }

        public string MdeFehler { get; set; }

        public string MdeWarnungen { get; set; }

        /// <summary>
        /// Memo des Beleges
        /// </summary>
        public string Memo { get; set; }

        /// <summary>
        /// Eindeutige Bezeichnung der Transporteinheit für die Zusammenführung, setzt sich zusammen aus: MDE-Geräte-Kennzeichen der MDE-Erfassungsmaschine_Sitzung_interne laufende Beleg-ID
        /// </summary>
        public string Transporteinheit { get; set; }

        /// <summary>
        /// Merkmal, ob der Beleg verarbeitet wurde.Wurde ein Beleg bereits verarbeitet, wird keine erneute Verarbeitung mehr vorgenommen.Ist der Wert gleich 0 bedeutet dies, dass der Beleg noch nicht verarbeitet wurde, ist der Wert -1, so war bei der letzten Verarbeitung ein Fehler aufgetreten.In letzterem Fall muss der Beleg erst wieder freigegeben werden, um einen erneuten Verarbeitungslauf zu starten.
        /// </summary>
        public short IstVerarbeitet { get; set; }

        /// <summary>
        /// Boolean view of IstVerarbeitet: true only for -1, which the column documentation
        /// describes as the error state of the last run. Writing false stores 0, the
        /// not-yet-processed state.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IstVerarbeitetBool
        {
            get
            {
                return IstVerarbeitet == -1;
            }
            set
            {
                if (value) IstVerarbeitet = -1; else IstVerarbeitet = 0;
            }
        }

        /// <summary>
        /// Merkmal, ob das Parken des Beleges innerhalb der Umlagerung bereits abgeschlossen ist.Wird gleich 0 gesetzt zu Beginn der Umlagerung, die Systemfunktionen-Prozedur für das Parken sollte den Wert für die jeweilige Belegpositionen auf den Wert -1 setzen, sobald das Parken erfolgreich abgeschlossen wurde.Sind alle Belegpositionen geparkt, kann aus der Umlagerung in die Kommissionierung gewechselt werden.
        /// </summary>
        public short? IstBearbeitet { get; set; }

        /// <summary>
        /// Nullable boolean view that keeps the null state: null maps to null both ways, -1 maps to
        /// true, and any other stored value reads as false.
        /// </summary>
        [SqlIgnoreProperty]
        public bool? IstBearbeitetBool
        {
            get
            {
                if (!IstBearbeitet.HasValue) return null;
                return IstBearbeitet.Value == -1;
            }
            set
            {
                if (!value.HasValue) IstBearbeitet = null;
                else if (value.Value) IstBearbeitet = -1; else IstBearbeitet = 0;
            }
        }

        /// <summary>
        /// ILN des Empfängers
        /// </summary>
        public string EmpfaengerILN { get; set; }

        /// <summary>
        /// Bestellnummer (der Lieferanten)
        /// </summary>
        public string Bestellnummer { get; set; }

        /// <summary>
        /// Merkmale, ob die Transporteinheit des Beleges zu schließen ist.Entscheidet die spätere Schnittstellenfunktion, dass die Transporteinheit weitergeführt werden kann, wird der Wert innerhalb der Belegtabelle wieder auf 0 gesetzt, die Info wird gespeichert, damit die nächste Ladung nach der Pickung nicht automatisch in dieselbe Transporteinheit wie diese Pickung geführt wird.Wir bisher für den vorigen Fall getrennte Sammelbelege erzeugt.Dies Kann aufgrund des Verschnittes nicht so gut unterstützt werden, daher soll die Lösung so aussehen, dass im Falle des Verschnittes erkannt wird, dass weitere Pickungen vorliegen und automatisch neue Transporteinheiten aufgemacht werden.Tritt dieser Fall ein, wird das aktuelle Flag "Transporteinheit schließen" auf 0 gesetzt, die Pickung anderer Artikel verbleibt aber in der aktuellen Transporteinheit. Die Ladungsträger sind mit der Nummer der zugeordneten Verarbeitungseinheit (=Transporteinheit) eindeutig gekennzeichnet. Die Schnittstelle entscheidet, ob die Transporteinheit geschlossen wird oder weitergeführt wird.
        /// </summary>
        public short TransporteinheitSchliessen { get; set; }

        /// <summary>
        /// True only when TransporteinheitSchliessen is -1. Writing false stores 0, the value the
        /// interface sets when the transport unit is carried on.
        /// </summary>
        [SqlIgnoreProperty]
        public bool TransporteinheitSchliessenBool
        {
            get
            {
                return TransporteinheitSchliessen == -1;
            }
            set
            {
                if (value) TransporteinheitSchliessen = -1; else TransporteinheitSchliessen = 0;
            }
        }

        /// <summary>
        /// Flag, ob der Beleg bereits in Bearbeitung ist
        /// </summary>
        public string InBearbeitung { get; set; }

        /// <summary>
        /// Liefertermin
        /// </summary>
        public DateTime? Liefertermin { get; set; }

        /// <summary>
        /// Belegnummer des zugeordneten Fertigungsauftrages (IDs werden eindeutige vergeben)
        /// </summary>
        public int? FaBelID { get; set; }

        /// <summary>
        /// Projektnummer
        /// </summary>
        public string Projektnummer { get; set; }

        /// <summary>
        /// Matchcode des Projektes
        /// </summary>
        public string ProjektMatchcode { get; set; }

        /// <summary>
        /// Endtermin
        /// </summary>
        public DateTime? Endtermin { get; set; }

        /// <summary>
        /// Anzahl Positionen, wird in der Prozedur zur Positionsaufschlüsselung gefüllt
        /// </summary>
        public int? AnzahlPositionen { get; set; }

        /// <summary>
        /// Flag, ob es sich um einen Sammelbeleg handelt
        /// </summary>
        public short IstSammelbeleg { get; set; }
        
        /// <summary>
        /// True only when IstSammelbeleg is -1; writing false stores 0.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IstSammelbelegBool
        {
            get
            {
                return IstSammelbeleg == -1;
            }
            set
            {
                if (value) IstSammelbeleg = -1; else IstSammelbeleg = 0;
            }
        }

        /// <summary>
        /// Typ des referenzierten Beleges (VK=Verkaufsvorgang, BE=Bestellvorgang, LS=Lieferschein, EL=Wareneingang, LM=Warenzugang, HV=Handelsvorgang, FA=Fertigungsauftrag, UL=Umlagerungsbeleg, KV=Kommissionierungsbeleg, AA=Angebotsvorgang, AV=Verkaufsaufträge, AB=Bestellaufträge, WV=Wartungsvorgang, SR=Stammdatenrückmeldung, BR=Batchrückmeldung)
        /// </summary>
        public string ReferenzTyp { get; set; }

        /// <summary>
        /// Farbe des Beleges, soll unterstützen, dass in der MDE unterschiedliche Belegarten schneller wiedererkannt werden
        /// </summary>
        public string FarbeIdHex { get; set; }

        /// <summary>
        /// Standard-Ziellagerplatz-ID für den Beleg.
        /// </summary>
        public int? DefaultZiellagerplatzID { get; set; }

        /// <summary>
        /// Matchcode des Belegempfängers
        /// </summary>
        public string Matchcode { get; set; }

        /// <summary>
        /// Unterschrift
        /// </summary>
        public byte[] Unterschrift { get; set; }

        /// <summary>
        /// Unterschrift.Format
        /// </summary>
        public string UnterschriftFormat { get; set; }

        /// <summary>
        /// Belegjahr (zur Unterscheidung von nicht kausalen Referenznummern, die in das nächste Jahr überlaufen können. Ist immer Pflichtfeld)
        /// </summary>
        public short? Belegjahr { get; set; }

        /// <summary>
        /// Erfassungsdauer in Sekunden
        /// </summary>
        public decimal? MdeErfassungDauer { get; set; }

        /// <summary>
        /// Zeitpunkt des Beginns der Belegerfassung
        /// </summary>
        public DateTime? MdeErfassungBeginn { get; set; }

        /// <summary>
        /// Zeitpunkt des Endes der Belegerfassung
        /// </summary>
        public DateTime? MdeErfassungEnde { get; set; }

        /// <summary>
        /// MDE-Geräte-Kennzeichen des MDE-Erfassungsgerätes, von dem das Referenzdatum stammt
        /// </summary>
        public string ReferenzMachineId { get; set; }

        /// <summary>
        /// Sessionnummer des MDE-Erfassungsgerätes, von dem das Referenzdatum stammt
        /// </summary>
        public int? ReferenzSessionId { get; set; }

        /// <summary>
        /// Interner Beleg-Schlüssel von abaMdeBelege des Beleges auf dem MDE-Erfassungsgerät, von dem das Referenzdatum stammt
        /// </summary>
        public long? ReferenzMdeBelId { get; set; }

        /// <summary>
        /// Soll das zugehörige Folgedokument bei Plausibilitäten gedruckt werden? Folgedokument wird nur bei positiver Plausibilität erstellt.Werteliste: -1 = immer drucken, 0 = nur bei Direkterfassung drucken, 10 = nie drucken (wird für die Folgedokumente nur bei Kommissionierung angeboten).
        /// </summary>
        public short? ZielbelegDrucken { get; set; }

        /// <summary>
        /// Ziellagerplatz-ID für den Beleg.
        /// </summary>
        public int? LagerPlatzID { get; set; }

        /// <summary>
        /// 0 = Normal, 5 = Freigabe erforderlich, 10 = Fehler bei ELBELOR und / oder elbelor_WAY, 15 = Freigabe erforderlich und Fehler bei ELBELOR und/ oder elbelor_WAY, 20 = Reprozessierung läuft, 25 = Reprozessierung läuft und Fehler bei Prozesses vorhanden, 30 = Gesperrt durch Systemfunktion / Prozedur für Sperrung.
        /// </summary>
        public short SperrStatus { get; set; }

        /// <summary>
        /// Kennzeichen, mit welchem zu erfassenden Modus der Beleg betrachtet werden soll.
        /// </summary>
        public short ScanModus { get; set; }

        /// <summary>
        /// Standort
        /// </summary>
        public string Standort { get; set; }

        /// <summary>
        /// Arbeitsplatz
        /// </summary>
        public string Arbeitsplatz { get; set; }

        /// <summary>
        /// MDE-Geräte Version
        /// </summary>
        [SqlIgnoreProperty]
        public string MdeGeraeteVersion { get; set; }

        /// <summary>
        /// Shallow copy: the Ladungstraeger, Positionen and Bilder lists, the signature byte array
        /// and other reference members are shared with the original, so changing them in the clone
        /// also changes the original.
        /// </summary>
        public MdeBeleg Clone()
        {
            return (MdeBeleg)MemberwiseClone();
        }

        [SqlIgnoreProperty]
        public List<MdeBelegLadungstraeger> Ladungstraeger { get; set; } = new List<MdeBelegLadungstraeger>();

        [SqlIgnoreProperty]
        public List<MdeBelegPosition> Positionen { get; set; } = new List<MdeBelegPosition>();

        [SqlIgnoreProperty]
        public List<MdeBelegeBilderItem> Bilder { get; set; } = new List<MdeBelegeBilderItem>();

        /// <summary>
        /// Depth-first, pre-order walk: each position comes first, then its SubPositionen
        /// recursively. It is lazy and re-reads the current lists each time it is enumerated.
        /// </summary>
        public IEnumerable<MdeBelegPosition> PositionenFlattern()
        {
            return Flattern(Positionen);
        }

        /// <summary>
        /// Die Upsert-Methode hat Probleme bei Microsoft SQL mit IDENTIES-Spalten. 
        /// Alle Tabelle haben darum aber als Teil der IDENTIES eine BelegID. Diese ist
        /// mit Beleginformationen gefüllt und kann leider im Falle der Sammelbelege auch nicht durch
        /// eine einzige Konstante ersetzt werden. 
        /// Angenehmer Nebeneffekt: Die IDs die wir vergeben haben auch eine fortlaufende Nummerierung
        /// Besonderheit: Wir können aktuell nicht mehr als 32.767 Positionen auf einmal verarbeiten. 
        /// Das ist aber auch nicht relevant, da wir die Session zeitnah absenden.
        /// Eine Änderung auf nummeric(8,0) sollte darum nicht nötig sein.
        /// </summary>
        public void UpdateKeys()
        {
            // Load carriers and pictures take over the four header key parts (Mandant, MdeBelID,
            // MachineID, SessionID), so set those on the document before calling this method.
            foreach (var lt in Ladungstraeger)
            {
                lt.Mandant = Mandant;
                lt.MdeBelID = MdeBelID;
                lt.MachineID = MachineID;
                lt.SessionID = SessionID;
            }

            foreach (var bilder in Bilder)
            {
                bilder.Mandant = Mandant;
                bilder.MdeBelID = MdeBelID;
                bilder.MachineID = MachineID;
                bilder.SessionID = SessionID;
            }

            // Positions are numbered in flattened order. Numbering starts above the current
            // maximum MdeBelPosID, so the new IDs never collide with the old ones. Example: the
            // maximum is 7 and there are three positions, so they become 8, 9 and 10 with PosIndex
            // 1, 2 and 3. Calling the method again moves the IDs further up.
            int index = 0;
            var positionen = PositionenFlattern();
            // The maximum is read before the loop starts, and the loop then overwrites MdeBelPosID
            // on the same objects. The flattened sequence is lazy, so it is walked again here, and
            // every walk reflects the current SubPositionen lists.
            int idx = positionen.Any() ? positionen.Max(p => p.MdeBelPosID) : 0;
            foreach (var pos in positionen)
            {
                index++;
                idx++;

                pos.Mandant = Mandant;
                pos.MdeBelPosID = idx;
                pos.MdeBelPosStID = 0;
                pos.PosIndex = index;
                pos.MdeBelID = MdeBelID;
                pos.MachineID = MachineID;
                pos.SessionID = SessionID;

                // Runs after the position's own keys are set, so that anything the position
                // derives from them sees the new values.
                pos.UpdateKeys();

                // Pictures of a position take the position's new MdeBelPosID. This is why this
                // step has to come after the ID is assigned above.
                foreach (var bilder in pos.Bilder)
                {
                    bilder.Mandant = Mandant;
                    bilder.SessionID = SessionID;
                    bilder.MachineID = MachineID;
                    bilder.MdeBelID = MdeBelID;
                    bilder.MdeBelPosID = pos.MdeBelPosID;
                }
            }
        }

        /// <summary>
        /// Recursive generator. The depth is limited by how deeply the subpositions are nested.
        /// </summary>
        private IEnumerable<MdeBelegPosition> Flattern(IEnumerable<MdeBelegPosition> positions)
        {
            foreach (var p in positions)
            {
                yield return p;
                foreach (var subP in Flattern(p.SubPositionen))
                    yield return subP;
            }
        }

        /// <summary>
        /// Füllt die Referenzdaten des aktuellen Einlagerungsbeleges mit ebendiesen des Einlagerungsbeleges.
        /// Einlagerungsbelege sind prinzipiell auch Ein-Auslagerungsbelege. Sie besitzen aber die Einlagerung als führenden Vorgangstypen.
        /// </summary>
        /// <param name="sollBeleg"></param>
        public void SetSollBeleg(MdeBeleg sollBeleg)
        {
            // A null target leaves all reference data unchanged.
            if (sollBeleg == null) return;
            ReferenzSessionId = sollBeleg.SessionID;
            ReferenzMachineId = sollBeleg.MachineID;
            ReferenzMdeBelId = sollBeleg.MdeBelID;
            Referenznummer = sollBeleg.Referenznummer;
            ReferenzBelID = sollBeleg.ReferenzBelID;
            ReferenzTyp = sollBeleg.ReferenzTyp;
            ReferenzA0Empfaenger = sollBeleg.ReferenzA0Empfaenger;
            ReferenzA1AdressNr = sollBeleg.ReferenzA1AdressNr;
            A1Anrede = sollBeleg.A1Anrede;
            A1Name1 = sollBeleg.A1Name1;
            A1Name2 = sollBeleg.A1Name2;
            A1Zusatz = sollBeleg.A1Zusatz;
            A1Strasse = sollBeleg.A1Strasse;
            A1PLZ = sollBeleg.A1PLZ;
            A1Ort = sollBeleg.A1Ort;
            A1Land = sollBeleg.A1Land;
            Versandart = sollBeleg.Versandart;
            Lieferbedingung = sollBeleg.Lieferbedingung;
            Projektnummer = sollBeleg.Projektnummer;
            FaBelID = sollBeleg.FaBelID;
            Liefertermin = sollBeleg.Liefertermin;
            Endtermin = sollBeleg.Endtermin;
            Empfaenger = sollBeleg.Empfaenger;
            EmpfaengerILN = sollBeleg.EmpfaengerILN;
            Matchcode = sollBeleg.Matchcode;
            // The user-defined fields are cloned, not shared, so later edits do not change the
            // target document. This throws if the target's UserDefinedFields is null.
            UserDefinedFields = sollBeleg.UserDefinedFields.Clone();
            Belegart = sollBeleg.Belegart;
            Belegkennzeichen = sollBeleg.Belegkennzeichen;
            IstSammelbelegBool = sollBeleg.IstSammelbelegBool;
            VorgangID = sollBeleg.VorgangID;
            Empfaenger = sollBeleg.Empfaenger;
            Matchcode = sollBeleg.Matchcode;

            // The target's memo is copied only when this document has no memo of its own; an
            // existing memo is always kept.
            if (string.IsNullOrWhiteSpace(Memo))
                Memo = sollBeleg.Memo;

            UserDefinedFields = sollBeleg.UserDefinedFields.Clone();
        }
        /// <summary>
        /// Only top-level Positionen are examined, not subpositions. A position counts as inside a
        /// picking run when the next marker after it is a KommissionierungEnde. It is outside when
        /// the next marker is a KommissionierungStart, when no marker follows, when the position is
        /// itself an end marker, or when it is not in the list at all.
        /// </summary>
        public bool IsPositionInKommProcess(MdeBelegPosition belPos)
        {
            if (Positionen.Contains(belPos))
            {
                var index = Positionen.IndexOf(belPos);

                // An end marker is never counted as part of its own run.
                if (belPos.PosType == MdePositionsType.KommissionierungEnde)
                {
                    return false;
                }
                else
                {
                    index++;
                    while (index <= Positionen.Count - 1)
                    {
                        if (Positionen[index].PosType == MdePositionsType.KommissionierungEnde)
                        {
                            return true;
                        }
                        else if (Positionen[index].PosType == MdePositionsType.KommissionierungStart)
                        {
                            return false;
                        }
                        else
                        {
                            index++;
                        }
                    }
                    return false;
                }
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// Returns one more than the highest ID over all nested positions, or 1 when there are
        /// none. Example: the IDs are 3 and 9, so the result is 10.
        /// </summary>
        public int GetNextBelPosId()
        {
            return PositionenFlattern().Any() ? PositionenFlattern().Max(a => a.MdeBelPosID) + 1 : 1;
        }

        /// <summary>
        /// The passed position is always the first entry in the result. Other positions are added
        /// only when the position is scanned from a pallet, the mode is Aufloesen, and either the
        /// pallet was scanned via a shipping unit or it is a mixed pallet.
        /// </summary>
        public List<MdeBelegPosition> GetProcessPositions(MdeBelegPosition mdeBelPos, PalInPalMode? palInPalMode)
        {
            var affectedPosns = new List<MdeBelegPosition>() { mdeBelPos };
            var refenz = mdeBelPos.Referenzen.FirstOrDefault();
            // Without a reference or a pallet on that reference there is nothing to group, so only
            // the position itself is returned.
            if (refenz == null) return affectedPosns;
            var refenzPal = refenz.Paletten.FirstOrDefault();
            if (refenzPal == null) return affectedPosns;

            // Besonderheit: Sobald *nicht* CompletePalls hintehreinander StartBlocks sind, soll die gesamte Umlagerung nicht gelten. 
            // Es muss dann der Kommissionierungsstart mit der nächsten Pals gekapselt werden. Insbesondere muss noch geschaut werden,
            // dass wir tatsächlich mit der "kompletten" Pal in die ganze Umlagerung rein gehen, dass also Versandeinheitsnummer UND Geschäftsjahr
            // in Referenz und Paletten-Item übereinstimmen.
            if (mdeBelPos.PaletteItem != null
                && (refenzPal.GescanntMitVersandeinheit.HasValue || mdeBelPos.PaletteItem.IsMischPalette)
                && palInPalMode == PalInPalMode.Aufloesen)
            {
                // Suche alle Belegpositionen, die ebenso Pllten Versandeinheiten waren.
                foreach (MdeBelegPosition bpos in Positionen.Where(p => p.Referenzen.Any() && p.Referenzen[0].Paletten.Any()))
                {
                    // Only the first reference and the first pallet of each top-level position are
                    // compared, matching how refenzPal was taken above.
                    var pal = bpos.Referenzen[0].Paletten[0];
                    // Mixed pallets are grouped by their own shipping unit and year. All other
                    // pallets are grouped by the shipping unit and year they were scanned with.
                    if (mdeBelPos.PaletteItem?.IsMischPalette == true)
                    {
                        if (refenzPal.Versandeinheit == pal.Versandeinheit && refenzPal.Belegjahr == pal.Belegjahr)
                        {
                            // The reference check leaves out the position itself, since it is
                            // already in the list.
                            if (bpos != mdeBelPos) affectedPosns.Add(bpos);
                        }
                    }
                    else if (pal.GescanntMitVersandeinheit == refenzPal.GescanntMitVersandeinheit
                        && pal.GescanntMitBelegJahr == refenzPal.GescanntMitBelegJahr)
                    {
                        if (bpos != mdeBelPos) affectedPosns.Add(bpos);
                    }
                }
            }
            return affectedPosns;
        }
        /// <summary>
        /// Walks the flattened positions from the last to the first. Article positions that come
        /// before a KommissionierungEnde, without a KommissionierungStart between them, are
        /// skipped. Start and end markers are never returned. The result is in reverse order.
        /// </summary>
        public List<MdeBelegPosition> GetPositionsWithoutOnlineKomm()
        {
            var result = new List<MdeBelegPosition>();
            var onlineKommActiv = false;

            // Von hinten nach vorne suchen und die ungültigen Posns einsammeln
            var posns = PositionenFlattern().ToList();
            for (var i = posns.Count() - 1; i >= 0; i--)
            {
                // This branch is empty on purpose: an article inside an online picking run is not
                // collected.
                if (onlineKommActiv
                    && posns[i].PosType == MdePositionsType.Artikel)
                {
                    // Ist nicht relevant. Ein Artikel hinter einem Komm-Ende
                }
                else if (posns[i].PosType == MdePositionsType.KommissionierungEnde)
                {
                    onlineKommActiv = true;
                }
                else if (posns[i].PosType == MdePositionsType.KommissionierungStart)
                {
                    onlineKommActiv = false;
                }
                else
                {
                    result.Add(posns[i]);
                }
            }
            return result;
        }
        /// <summary>
        /// Removes the given positions from the top-level list only; nested subpositions are not
        /// touched. It then removes adjacent start/end marker pairs that were left with nothing
        /// between them. The removed markers are appended to the caller's list, which is also
        /// returned.
        /// </summary>
        public List<MdeBelegPosition> DeletePositions(List<MdeBelegPosition> affectedPosns)
        {
            foreach (var item in affectedPosns)
            {
                Positionen.Remove(item);
            }

            // Es ist ggf. noch ungültiges komm ende + anfang liegen geblieben
            var index = Positionen.Count - 1;
            // The loop stops before index 0, because each check also looks at the element before
            // the current one.
            while (index > 0)
            {
                if (Positionen[index].PosType == MdePositionsType.KommissionierungEnde
                    && Positionen[index - 1].PosType == MdePositionsType.KommissionierungStart)
                {
                    affectedPosns.Add(Positionen[index]);
                    // The end marker is removed first, so that index-1 still points to its start
                    // marker. The extra decrement skips past the pair that was just removed.
                    Positionen.RemoveAt(index);
                    affectedPosns.Add(Positionen[index - 1]);
                    Positionen.RemoveAt(index - 1);
                    index--;
                }
                index--;
            }

            return affectedPosns;
        }
    }
}
