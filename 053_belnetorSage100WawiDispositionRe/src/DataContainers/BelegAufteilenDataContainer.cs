/*
 * Holds the data for splitting a document quantity as a field container. Every property reads and
 * writes a named entry of the base DataContainer through GetValue<T> and the string indexer; the
 * class declares no fields of its own. Header values such as year, date, user, site, article,
 * variant, quantities, conversion factors and two consideration flags sit beside a set of
 * BelegAufteilenPosDataContainer children in Positionen, a ParameterBag and a Canceled flag with
 * its message. Both constructors end with Positionen holding a new empty set.
 */
namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.DataContainers
{
  using System;
  using Renlarex.Core.Data;
  using Renlarex.OfficeLine.Shared;

  /// <summary>
  /// Klasse  BelegAufteilenDataContainer.
  /// </summary>
  public class BelegAufteilenDataContainer : DataContainer
  {

    #region Constructors

    /// <summary>
    /// Initializes a new instance of the <see cref="BelegAufteilenDataContainer"/> class.
    /// Parameterloser Konstruktor.
    /// </summary>
    public BelegAufteilenDataContainer()
    {
      // Callers can add positions straight after construction because the set already exists.
      this.Positionen = new DataContainerSet<BelegAufteilenPosDataContainer>();
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="BelegAufteilenDataContainer" /> class.
    /// Konstruktor. Es wird ein neuer Container auf Basis des uebergebenen Datencontainers erstellt.
    /// </summary>
    /// <param name="element">End Datencontaner, von dem dieser Container ableitet wird.</param>
    public BelegAufteilenDataContainer(IDataContainerElement element)
      : base(element)
    {
      // Runs after base(element), so even if the base copied a Positionen entry from the element,
      // this line replaces it with an empty set.
      this.Positionen = new DataContainerSet<BelegAufteilenPosDataContainer>();
    }

    #endregion

    #region Properties

    /// <summary>
    /// Each property stores its value under a string key equal to its name. The container holds the
    /// key, not the property name, so renaming one without the other makes the getter miss the
    /// stored entry.
    /// </summary>
    public int RecordId
    {
      get
      {
        return this.GetValue<int>("RecordId");
      }

      set
      {
        this["RecordId"] = value;
      }
    }

    /// <summary>
    /// Belegjahr and Erfassungsart are read and written as short, so only values from -32768 to
    /// 32767 fit.
    /// </summary>
    public short Belegjahr
    {
      get
      {
        return this.GetValue<short>("Belegjahr");
      }

      set
      {
        this["Belegjahr"] = value;
      }
    }

    public DateTime Belegdatum
    {
      get
      {
        return this.GetValue<DateTime>("Belegdatum");
      }

      set
      {
        this["Belegdatum"] = value;
      }
    }

    public string Benutzer
    {
      get
      {
        return this.GetValue<string>("Benutzer");
      }

      set
      {
        this["Benutzer"] = value;
      }
    }

    public string Standort
    {
      get
      {
        return this.GetValue<string>("Standort");
      }

      set
      {
        this["Standort"] = value;
      }
    }

    public string Artikelnummer
    {
      get
      {
        return this.GetValue<string>("Artikelnummer");
      }

      set
      {
        this["Artikelnummer"] = value;
      }
    }

    public string ArtikelMatchcode
    {
      get
      {
        return this.GetValue<string>("ArtikelMatchcode");
      }

      set
      {
        this["ArtikelMatchcode"] = value;
      }
    }

    public int AuspraegungID
    {
      get
      {
        return this.GetValue<int>("AuspraegungID");
      }

      set
      {
        this["AuspraegungID"] = value;
      }
    }

    public string AuspraegungText
    {
      get
      {
        return this.GetValue<string>("AuspraegungText");
      }

      set
      {
        this["AuspraegungText"] = value;
      }
    }

    public string Belegkennzeichen
    {
      get
      {
        return this.GetValue<string>("Belegkennzeichen");
      }

      set
      {
        this["Belegkennzeichen"] = value;
      }
    }
        
    public short Erfassungsart
    {
      get
      {
        return this.GetValue<short>("Erfassungsart");
      }

      set
      {
        this["Erfassungsart"] = value;
      }
    }

    /// <summary>
    /// The decimal place counts are only stored here; this class rounds neither Disponieren nor
    /// DisponierenEK with them.
    /// </summary>
    public int DezimalstellenBasis
    {
      get
      {
        return this.GetValue<int>("DezimalstellenBasis");
      }

      set
      {
        this["DezimalstellenBasis"] = value;
      }
    }

    public int DezimalstellenEK
    {
      get
      {
        return this.GetValue<int>("DezimalstellenEK");
      }

      set
      {
        this["DezimalstellenEK"] = value;
      }
    }
        
    /// <summary>
    /// Gets or sets - <c> decimal </c>.
    /// </summary>
    public decimal Disponieren
    {
      get
      {
        return this.GetValue<decimal>("Disponieren");
      }

      set
      {
        this["Disponieren"] = value;
      }
    }
        
    /// <summary>
    /// Gets or sets - <c> decimal </c>.
    /// </summary>
    public decimal DisponierenEK
    {
      get
      {
        return this.GetValue<decimal>("DisponierenEK");
      }

      set
      {
        this["DisponierenEK"] = value;
      }
    }
        
    /// <summary>
    /// Gets or sets - <c> enum - Lieferterminmodus </c>.
    /// </summary>
    public Constants.MengenaufteilungLieferterminModus LieferterminModus
    {
      get
      {
        // The enum value is stored as is and read back as
        // Constants.MengenaufteilungLieferterminModus, so the stored entry must convert to that
        // enum type.
        return this.GetValue<Constants.MengenaufteilungLieferterminModus>("LieferterminModus");
      }

      set
      {
        this["LieferterminModus"] = value;
      }
    }

    /// <summary>
    /// Gets or sets - <c> string - Lieferant </c>.
    /// Der Name des vorzuschlagenden Lieferanten
    /// </summary>
    public string Lieferant
    {
      get
      {
        return this.GetValue<string>("Lieferant");
      }

      set
      {
        this["Lieferant"] = value;
      }
    }

    /// <summary>
    /// Gets or sets - <c> string - Matchcode des Lieferanten</c>.
    /// </summary>
    public string LieferantMatchcode
    {
      get
      {
        return this.GetValue<string>("LieferantMatchcode");
      }

      set
      {
        this["LieferantMatchcode"] = value;
      }
    }

    /// <summary>
    /// Two separate conversion factors are kept; this class applies neither to any quantity.
    /// </summary>
    public decimal UmrechnungsfaktorEK
    {
      get
      {
        return this.GetValue<decimal>("UmrechnungsfaktorEK");
      }

      set
      {
        this["UmrechnungsfaktorEK"] = value;
      }
    }

    public decimal UmrechnungsfaktorVPEK
    {
      get
      {
        return this.GetValue<decimal>("UmrechnungsfaktorVPEK");
      }

      set
      {
        this["UmrechnungsfaktorVPEK"] = value;
      }
    }

    public decimal Mindestbestellmenge
    {
      get
      {
        return this.GetValue<decimal>("Mindestbestellmenge");
      }

      set
      {
        this["Mindestbestellmenge"] = value;
      }
    }

    public decimal Gebindemenge
    {
      get
      {
        return this.GetValue<decimal>("Gebindemenge");
      }

      set
      {
        this["Gebindemenge"] = value;
      }
    }

    public int AnzahlBelege
    {
      get
      {
        return this.GetValue<int>("AnzahlBelege");
      }

      set
      {
        this["AnzahlBelege"] = value;
      }
    }

    /// <summary>
    /// Gets or sets - <c> integer - Die Session-Id</c>.
    /// </summary>
    public int SessionId
    {
      get
      {
        return this.GetValue<int>("SessionId");
      }

      set
      {
        this["SessionId"] = value;
      }
    }

    public string Dispostapel
    {
      get
      {
        return this.GetValue<string>("Dispostapel");
      }

      set
      {
        this["Dispostapel"] = value;
      }
    }        
        
    /// <summary>
    /// This flag and MindestBestellMengeBeruecksichtigen are plain bool entries; nothing here ties
    /// them to Gebindemenge or Mindestbestellmenge.
    /// </summary>
    public bool GebindeFaktorBeruecksichtigen
    {
      get
      {
        return this.GetValue<bool>("GebindeFaktorBeruecksichtigen");
      }

      set
      {
        this["GebindeFaktorBeruecksichtigen"] = value;
      }
    }
        
    public bool MindestBestellMengeBeruecksichtigen
    {
      get
      {
        return this.GetValue<bool>("MindestBestellMengeBeruecksichtigen");
      }

      set
      {
        this["MindestBestellMengeBeruecksichtigen"] = value;
      }
    }

    /// <summary>
    /// The setter replaces the whole set under the Positionen key, so a set obtained earlier is no
    /// longer the one stored here.
    /// </summary>
    public DataContainerSet<BelegAufteilenPosDataContainer> Positionen
    {
      get
      {
        return this.GetValue<DataContainerSet<BelegAufteilenPosDataContainer>>("Positionen");
      }

      set
      {
        this["Positionen"] = value;
      }
    }
    
    /// <summary>
    /// The constructors do not create a ParameterBag, so this entry holds a bag only after a caller
    /// sets one.
    /// </summary>
    public ParameterBag Bag
    {
      get
      {
        return this.GetValue<ParameterBag>("Bag");
      }

      set
      {
        this["Bag"] = value;
      }
    }

    /// <summary>
    /// Gets or sets - <c> bool </c>.
    /// </summary>
    public bool Canceled
    {
      // Canceled and CanceledMessage are independent entries; setting one neither sets nor clears
      // the other.
      get
      {
        return this.GetValue<bool>("Canceled");
      }

      set
      {
        this["Canceled"] = value;
      }
    }        

    /// <summary>
    /// Gets or sets - <c> string </c>.
    /// </summary>
    public string CanceledMessage
    {
      get
      {
        return this.GetValue<string>("CanceledMessage");
      }

      set
      {
        this["CanceledMessage"] = value;
      }
    }
        
    #endregion Properties
  }
}
