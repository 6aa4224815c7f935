namespace belnetor.Sage100.Wawi.Belegsteuerung.RealTimeData.DataContainers
	{
		/// <summary>
		/// Der DatenContainer enthält die Stuecklisten-Kopfdaten, die Stuecklisten-Objektdaten
		/// und wichtige berechnete Daten, welche zur dynamischen Anzeige benötigt werden
		/// </summary>
		public class HandelsstuecklistenDataContainer : Renlarex.Core.Data.DataContainer
		{
			/// <summary>
			/// Initialisiert den Container
			/// </summary>
			public HandelsstuecklistenDataContainer()
			{
				// Only this constructor creates the component set, so code that uses it can add to
				// Elemente at once. The constructor taking dc does not create it, so Elemente
				// holds whatever the base reads from dc.
				this.Elemente = new Renlarex.Core.Data.DataContainerSet<HandelsstuecklistenElementeDataContainer>();
			}

			/// <summary>
			/// Initialisiert den Container mit Daten aus dem DataContainerElement
			/// </summary>
			/// <param name="dc">Datencontainerelement</param>
			public HandelsstuecklistenDataContainer(Renlarex.Core.Data.IDataContainerElement dc)
				: base(dc)
			{
			}

			/// <summary>
			/// Artikelnummer
			/// </summary>
			public string Artikelnummer
			{
				// Each property reads and writes the container value under a key equal to its own
				// name. Changing a key string alone cuts the property off from data stored under
				// the old key.
				get { return base.GetValue<string>("Artikelnummer"); }
				set { base["Artikelnummer"] = value; }
			}

			/// <summary>
			/// Auspraegungsnummer
			/// </summary>
			public int AuspraegungID
			{
				get { return base.GetValue<int>("AuspraegungID"); }
				set { base["AuspraegungID"] = value; }
			}

			/// <summary>
			/// Artikelbezeichnung 1
			/// </summary>
			public string Bezeichnung1
			{
				get { return base.GetValue<string>("Bezeichnung1"); }
				set { base["Bezeichnung1"] = value; }
			}

			/// <summary>
			/// Artikelbezeichnung 2
			/// </summary>
			public string Bezeichnung2
			{
				get { return base.GetValue<string>("Bezeichnung2"); }
				set { base["Bezeichnung2"] = value; }
			}

			/// <summary>
			/// Auspraegungstext
			/// </summary>
			public string AuspraegungText
			{
				get { return base.GetValue<string>("AuspraegungText"); }
				set { base["AuspraegungText"] = value; }
			}

			/// <summary>
			/// Belegnummer
			/// </summary>
			public int BelID
			{
				get { return base.GetValue<int>("BelID"); }
				set { base["BelID"] = value; }
			}

			/// <summary>
			/// Belegpositionnummer
			/// </summary>
			public int BelPosID
			{
				get { return base.GetValue<int>("BelPosID"); }
				set { base["BelPosID"] = value; }
			}

			/// <summary>
			/// Menge
			/// </summary>
			public decimal Menge
			{
				// Menge, MengeBasis, MengeHandel and MengeVerpackung are stored independently. No
				// setter here recalculates the others, so whoever changes one must update the
				// rest.
				get { return base.GetValue<decimal>("Menge"); }
				set { base["Menge"] = value; }
			}

			/// <summary>
			/// Anzahl Nachkommastellen der Menge
			/// </summary>
			public short MengeNks
			{
				// Decimal-place counts are only stored. No value in this container is rounded to
				// them.
				get { return base.GetValue<short>("MengeNks"); }
				set { base["MengeNks"] = value; }
			}

			/// <summary>
			/// Mengeneinheit
			/// </summary>
			public string Mengeneinheit
			{
				get { return base.GetValue<string>("Mengeneinheit"); }
				set { base["Mengeneinheit"] = value; }
			}

			/// <summary>
			/// Menge in Basiseinheit
			/// </summary>
			public decimal MengeBasis
			{
				get { return base.GetValue<decimal>("MengeBasis"); }
				set { base["MengeBasis"] = value; }
			}

			/// <summary>
			/// Anzahl Nachkommastellen der Menge in Basiseinheit
			/// </summary>
			public short MengeBasisNks
			{
				get { return base.GetValue<short>("MengeBasisNks"); }
				set { base["MengeBasisNks"] = value; }
			}

			/// <summary>
			/// Basiseinheit
			/// </summary>
			public string MengeBasiseinheit
			{
				get { return base.GetValue<string>("MengeBasiseinheit"); }
				set { base["MengeBasiseinheit"] = value; }
			}

			/// <summary>
			/// Menge in Handelseinheit
			/// </summary>
			public decimal MengeHandel
			{
				get { return base.GetValue<decimal>("MengeHandel"); }
				set { base["MengeHandel"] = value; }
			}

			/// <summary>
			/// Handelseinheit
			/// </summary>
			public string MengeHandeleinheit
			{
				get { return base.GetValue<string>("MengeHandeleinheit"); }
				set { base["MengeHandeleinheit"] = value; }
			}

			/// <summary>
			/// Anzahl Nachkommastellen der Handelseinheit
			/// </summary>
			public short MengeHandeleinheitNks
			{
				get { return base.GetValue<short>("MengeHandeleinheitNks"); }
				set { base["MengeHandeleinheitNks"] = value; }
			}

			/// <summary>
			/// Umrechnungsfaktor Handelsmengeneinheit in Basismengeneinheit
			/// </summary>
			public decimal UmrechnungsfaktorHandelME
			{
				// The factor is stored as given, and zero or negative values are not rejected.
				// Read as the summary describes, MengeHandel 2 with factor 12 corresponds to
				// MengeBasis 24, but nothing here computes that.
				get
				{
					return base.GetValue<decimal>("UmrechnungsfaktorHandelME");
				}
				set
				{
					base["UmrechnungsfaktorHandelME"] = value;
				}
			}

			/// <summary>
			/// Verpackungsmenge
			/// </summary>
			public decimal MengeVerpackung
			{
				get { return base.GetValue<decimal>("MengeVerpackung"); }
				set { base["MengeVerpackung"] = value; }
			}

			/// <summary>
			/// Verpackungseinheit
			/// </summary>
			public string MengeVerpackungseinheit
			{
				get
				{
					return base.GetValue<string>("MengeVerpackungseinheit");
				}
				set
				{
					base["MengeVerpackungseinheit"] = value;
				}
			}

			/// <summary>
			/// Anzahl Nachkommastellen der Verpackung
			/// </summary>
			public short MengeVerpackungseinheitNks
			{
				get
				{
					return base.GetValue<short>("MengeVerpackungseinheitNks");
				}
				set
				{
					base["MengeVerpackungseinheitNks"] = value;
				}
			}

			/// <summary>
			/// Umrechnungsfaktor Verpackungsmengeneinheit in Basismengeneinheit
			/// </summary>
			public decimal UmrechnungsfaktorVerpackungME
			{
				// Like the trade-unit factor, this one is only stored. MengeBasis is not updated
				// when it changes.
				get { return base.GetValue<decimal>("UmrechnungsfaktorVerpackungME"); }
				set { base["UmrechnungsfaktorVerpackungME"] = value; }
			}

			/// <summary>
			/// Stuecklistenart
			/// </summary>
			public short Mengenart
			{
				get { return base.GetValue<short>("Mengenart"); }
				set { base["Mengenart"] = value; }
			}

			/// <summary>
			/// Einzelpreis
			/// </summary>
			public decimal Einzelpreis
			{
				get { return base.GetValue<decimal>("Einzelpreis"); }
				set { base["Einzelpreis"] = value; }
			}

			/// <summary>
			/// berechneter Einzelpreis
			/// </summary>
			public decimal EinzelpreisBerechnet
			{
				// A computed and an entered price can be held side by side. Setting Einzelpreis
				// does not change IstEinzelpreisManuell, so the flag must be set separately.
				get { return base.GetValue<decimal>("EinzelpreisBerechnet"); }
				set { base["EinzelpreisBerechnet"] = value; }
			}

			/// <summary>
			/// Anzahl Nachkommastellen des Einzelpreises
			/// </summary>
			public short EinzelpreisNks
			{
				get { return base.GetValue<short>("EinzelpreisNks"); }
				set { base["EinzelpreisNks"] = value; }
			}

			/// <summary>
			/// Einzelpreis manuell editiert
			/// </summary>
			public bool IstEinzelpreisManuell
			{
				get { return base.GetValue<bool>("IstEinzelpreisManuell"); }
				set { base["IstEinzelpreisManuell"] = value; }
			}

			/// <summary>
			/// String mit Liste der Stuecklistenelemente im Json-Format
			/// </summary>
			public string ElementeJson
			{
				// ElementeJson and Elemente are separate stores of the component list. Nothing
				// here keeps them in step, so after one changes the other is stale until it is
				// rewritten.
				get { return base.GetValue<string>("ElementeJson"); }
				set { base["ElementeJson"] = value; }
			}

			/// <summary>
			/// Liste der enthaltenen Stuecklistenelement-Containerobjekte
			/// </summary>
			public Renlarex.Core.Data.DataContainerSet<HandelsstuecklistenElementeDataContainer> Elemente
			{
				// Unlike every other property, Elemente is held as a child container, not as a
				// plain value. The setter replaces the child stored under "Elemente".
				get { return base.GetChild<Renlarex.Core.Data.DataContainerSet<HandelsstuecklistenElementeDataContainer>>("Elemente"); }
				set { base.SetChild(value, "Elemente"); }
			}
		}

		/// <summary>
		/// enthält die Daten eines Elements einer Handelsstueckliste
		/// </summary>
		public class HandelsstuecklistenElementeDataContainer : Renlarex.Core.Data.DataContainer
		{
			/// <summary>
			/// Initialisiert den Container
			/// </summary>
			public HandelsstuecklistenElementeDataContainer()
			{
			}

			/// <summary>
			/// Initialisiert den Container mit Daten aus dem DataContainerElement
			/// </summary>
			/// <param name="dc">Datencontainerelement</param>
			public HandelsstuecklistenElementeDataContainer(Renlarex.Core.Data.IDataContainerElement dc)
				: base(dc)
			{
			}

			/// <summary>
			/// Stueckliste
			/// </summary>
			public string Stueckliste
			{
				get { return base.GetValue<string>("Stueckliste"); }
				set { base["Stueckliste"] = value; }
			}

			/// <summary>
			/// Stuecklistenauspraegung
			/// </summary>
			public int StuecklisteAuspraegungID
			{
				get { return base.GetValue<int>("StuecklisteAuspraegungID"); }
				set { base["StuecklisteAuspraegungID"] = value; }
			}

			/// <summary>
			/// Artikelnummer
			/// </summary>
			public string Artikelnummer
			{
				get { return base.GetValue<string>("Artikelnummer"); }
				set { base["Artikelnummer"] = value; }
			}

			/// <summary>
			/// Artikelbezeichnung 1
			/// </summary>
			public string Bezeichnung1
			{
				get { return base.GetValue<string>("Bezeichnung1"); }
				set { base["Bezeichnung1"] = value; }
			}

			/// <summary>
			/// Artikelbezeichnung 2
			/// </summary>
			public string Bezeichnung2
			{
				get { return base.GetValue<string>("Bezeichnung2"); }
				set { base["Bezeichnung2"] = value; }
			}

			/// <summary>
			/// Artikelauspraegung zur Artikelnummer
			/// </summary>
			public int AuspraegungID
			{
				get { return base.GetValue<int>("AuspraegungID"); }
				set { base["AuspraegungID"] = value; }
			}

			/// <summary>
			/// Artikelauspraegung als Text
			/// </summary>
			public string AuspraegungText
			{
				get { return base.GetValue<string>("AuspraegungText"); }
				set { base["AuspraegungText"] = value; }
			}

			/// <summary>
			/// Positions-ID in der Stueckliste
			/// </summary>
			public int BelPosStID
			{
				get { return base.GetValue<int>("BelPosStID"); }
				set { base["BelPosStID"] = value; }
			}

			/// <summary>
			/// ID der Stueckliste
			/// </summary>
			public int Referenz
			{
				get { return base.GetValue<int>("Referenz"); }
				set { base["Referenz"] = value; }
			}

			/// <summary>
			/// Stuecklistentyp
			/// </summary>
			public short StuecklistenTyp
			{
				get { return base.GetValue<short>("StuecklistenTyp"); }
				set { base["StuecklistenTyp"] = value; }
			}

			/// <summary>
			/// Einzelpreis
			/// </summary>
			public decimal Einzelpreis
			{
				get { return base.GetValue<decimal>("Einzelpreis"); }
				set { base["Einzelpreis"] = value; }
			}

			/// <summary>
			/// berechneter Einzelpreis
			/// </summary>
			public decimal EinzelpreisBerechnet
			{
				get
				{
					return base.GetValue<decimal>("EinzelpreisBerechnet");
				}
				set
				{
					base["EinzelpreisBerechnet"] = value;
				}
			}

			/// <summary>
			/// Einzelpreis manuell editiert
			/// </summary>
			public bool IstEinzelpreisManuell
			{
				get
				{
					return base.GetValue<bool>("IstEinzelpreisManuell");
				}
				set
				{
					base["IstEinzelpreisManuell"] = value;
				}
			}

			/// <summary>
			/// Anzahl verwendeter Nachkommastellen
			/// </summary>
			public short EinzelpreisNks
			{
				get { return base.GetValue<short>("EinzelpreisNks"); }
				set { base["EinzelpreisNks"] = value; }
			}

			/// <summary>
			/// Gesamtpreis
			/// </summary>
			public decimal Gesamtpreis
			{
				get { return base.GetValue<decimal>("Gesamtpreis"); }
				set { base["Gesamtpreis"] = value; }
			}

			/// <summary>
			/// berechneter Gesamtpreis
			/// </summary>
			public decimal GesamtpreisBerechnet
			{
				// As with Einzelpreis, the computed and the stored total are separate values.
				// Neither is derived from the other or from MengeBasis here.
				get
				{
					return base.GetValue<decimal>("GesamtpreisBerechnet");
				}
				set
				{
					base["GesamtpreisBerechnet"] = value;
				}
			}

			/// <summary>
			/// Gesamtpreis intern
			/// </summary>
			public decimal GesamtpreisInternEW
			{
				get
				{
					return base.GetValue<decimal>("GesamtpreisInternEW");
				}
				set
				{
					base["GesamtpreisInternEW"] = value;
				}
			}

			/// <summary>
			/// Mengenmultiplikator
			/// </summary>
			public decimal MengeFaktor
			{
				// MengeFaktor, MengeBasis and MengeBasisBerechnet are three separate values. None
				// of them is derived from the others in this class.
				get { return base.GetValue<decimal>("MengeFaktor"); }
				set { base["MengeFaktor"] = value; }
			}

			/// <summary>
			/// Menge in Basiseinheit
			/// </summary>
			public decimal MengeBasis
			{
				get { return base.GetValue<decimal>("MengeBasis"); }
				set { base["MengeBasis"] = value; }
			}

			/// <summary>
			/// berechnete Menge in Basiseinheit
			/// </summary>
			public decimal MengeBasisBerechnet
			{
				get
				{
					return base.GetValue<decimal>("MengeBasisBerechnet");
				}
				set
				{
					base["MengeBasisBerechnet"] = value;
				}
			}

			/// <summary>
			/// Basiseinheit
			/// </summary>
			public string MengeBasiseinheit
			{
				get
				{
					return base.GetValue<string>("MengeBasiseinheit");
				}
				set
				{
					base["MengeBasiseinheit"] = value;
				}
			}

			/// <summary>
			/// Anzahl Nachkommastellen
			/// </summary>
			public short MengeBasisNks
			{
				get { return base.GetValue<short>("MengeBasisNks"); }
				set { base["MengeBasisNks"] = value; }
			}

			/// <summary>
			/// Preiseinheit
			/// </summary>
			public int Preiseinheit
			{
				get { return base.GetValue<int>("Preiseinheit"); }
				set { base["Preiseinheit"] = value; }
			}

			/// <summary>
			/// Sortierung
			/// </summary>
			public int Sortierung
			{
				// Sortierung is only a stored number. The order of the DataContainerSet is not
				// changed by it, and duplicate values are not prevented.
				get { return base.GetValue<int>("Sortierung"); }
				set { base["Sortierung"] = value; }
			}

			/// <summary>
			/// Zeile zum Löschen vorsehen
			/// </summary>
			public bool Loeschen
			{
				// Loeschen, Einfuegen and Uebernehmen are independent flags. Nothing here stops a
				// row from carrying several of them at once.
				get { return base.GetValue<bool>("Loeschen"); }
				set { base["Loeschen"] = value; }
			}

			/// <summary>
			/// Zeile ist eingefügt
			/// </summary>
			public bool Einfuegen
			{
				get { return base.GetValue<bool>("Einfuegen"); }
				set { base["Einfuegen"] = value; }
			}

			/// <summary>
			/// Zeile übernehmen
			/// </summary>
			public bool Uebernehmen
			{
				get { return base.GetValue<bool>("Uebernehmen"); }
				set { base["Uebernehmen"] = value; }
			}
		}
	}
