/*
 * Holds one row of settings, tied to the abaMdeBelegarten table by its SqlTableInstruction
 * attribute, together with related lists and lookups that carry SqlIgnoreProperty. Many columns
 * are short flags that store -1 for true and 0 for false. Each such flag has a Bool companion that
 * reads only -1 as true and writes back -1 or 0, and the short? flags also carry null through in
 * both directions. Values keyed by an int id in Eigenschaften are read through GetProperty, which
 * converts the stored string to the requested type and falls back to a default on any failure.
 * Clone returns a shallow copy of the whole row.
 */
using belnetor.Data;
namespace belnetor.MdeNext.Data;

[SqlTableInstruction("abaMdeBelegarten")]
public class MdeBelegartenItem
{
    /// <summary>
    /// Starts empty, so every GetProperty call returns its default until something fills this
    /// dictionary. The keys are the property ids later passed to GetProperty.
    /// </summary>
    [SqlIgnoreProperty]
    public Dictionary<int, string> Eigenschaften { get; set; } = new();

    [SqlIgnoreProperty]
    public List<BelegartenUserFavoritenItem> Favoriten { get; set; } = new();

    [SqlIgnoreProperty] public string? SollbelegView { get; set; }

    [SqlIgnoreProperty] public List<MdeBelegartenArtikelItem> Artikeln { get; set; } = new();
    /// <summary>
    /// Starts null and is not derived from the AnzeigeGruppe column anywhere in this class, so
    /// whoever loads the row must set it separately.
    /// </summary>
    [SqlIgnoreProperty] public MdeBelegartenAnzeigegruppeItem? AnzeigeGruppeItem { get; set; }

    /// <summary>
    /// A plain bool that nothing here computes from the Favoriten list. The two are set
    /// independently of each other.
    /// </summary>
    [SqlIgnoreProperty] public bool Favorite { get; set; }

    public T? GetProperty<T>(int propId, T? @default)
    {
        try
        {
            if (!Eigenschaften.ContainsKey(propId))
            {
                return @default;
            }

            var value = Eigenschaften[propId];

            // The value type is declared as non-nullable string, yet a null entry can still be
            // stored. It is treated exactly like a missing key.
            if (value is null)
            {
                return @default;
            }
            
            // For bool the string must first parse as a short. So "1" and "-1" give true and "0"
            // gives false, while "true" throws a FormatException and "40000" overflows short; both
            // end in @default through the catch.
            if (typeof(T) == typeof(bool))
            {
                var val = (short)Convert.ChangeType(value, typeof(short)) != 0;
                return (T?)Convert.ChangeType(val, typeof(T));
            }
            else
            {
                // Convert.ChangeType parses with the current thread culture, so a decimal string
                // can convert differently depending on whether that culture uses a comma or a
                // point as the separator.
                return (T?)Convert.ChangeType(value, typeof(T));
            }


        }
        catch
        {
            // The bare catch also takes an InvalidCastException for a target type that a string
            // cannot be converted to. A wrong T therefore reads the same as an absent entry, with
            // no sign of the difference.
            return @default;
        }
    }

    /// <summary>
    /// For an unconstrained T, default(T?) is simply default(T). So GetProperty&lt;int&gt;(5) on a
    /// missing id returns 0 rather than null, while GetProperty&lt;string&gt;(5) returns null.
    /// </summary>
    public T? GetProperty<T>(int propId)
    {
        return GetProperty(propId, default(T?));
    }

    /// <summary>
    /// Carries the Key attribute and starts as an empty string, so it is never null right after
    /// construction even before the row is loaded.
    /// </summary>
    [Key] public string Kennzeichen { get; set; } = "";

    public string? Bezeichnung { get; set; }

    public string? Referenzfeld { get; set; }

    public string? Standardtext { get; set; }

    /// <summary>
    /// Raw column value where -1 stands for true and 0 for false. The IstEKBelegBool property below
    /// translates it, and every later flag column with a Bool companion follows the same scheme.
    /// </summary>
    public short IstEKBeleg { get; set; }

    /// <summary>
    /// Reads true only for exactly -1, so any other stored value, 1 included, reads false. The
    /// setter writes only -1 or 0, which means reading a stored 1 and writing the result back turns
    /// it into 0.
    /// </summary>
    [SqlIgnoreProperty] public bool IstEKBelegBool
    {
        // Convert.ToInt32(-1) is just the int -1, and the short is widened to int for the
        // comparison, so this equals a plain comparison with -1.
        get => IstEKBeleg == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstEKBeleg = -1;
            }
            else
            {
                IstEKBeleg = 0;
            }
        }
    }

    public short IstVKBeleg { get; set; }

    [SqlIgnoreProperty] public bool IstVKBelegBool
    {
        get => IstVKBeleg == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstVKBeleg = -1;
            }
            else
            {
                IstVKBeleg = 0;
            }
        }
    }

    public short IstBestellDispo { get; set; }

    [SqlIgnoreProperty] public bool IstBestellDispoBool
    {
        get => IstBestellDispo == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstBestellDispo = -1;
            }
            else
            {
                IstBestellDispo = 0;
            }
        }
    }

    public short IstLagerbewegung { get; set; }

    [SqlIgnoreProperty] public bool IstLagerbewegungBool
    {
        get => IstLagerbewegung == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstLagerbewegung = -1;
            }
            else
            {
                IstLagerbewegung = 0;
            }
        }
    }

    public short IstInventur { get; set; }

    [SqlIgnoreProperty] public bool IstInventurBool
    {
        get => IstInventur == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstInventur = -1;
            }
            else
            {
                IstInventur = 0;
            }
        }
    }

    public short IstOhneEmpfaenger { get; set; }

    [SqlIgnoreProperty] public bool IstOhneEmpfaengerBool
    {
        get => IstOhneEmpfaenger == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstOhneEmpfaenger = -1;
            }
            else
            {
                IstOhneEmpfaenger = 0;
            }
        }
    }

    /// <summary>
    /// ChargenpflichtModus, NachweispflichtModus and Bestandswirkung have no Bool companion. Their
    /// values pass through unchanged and are not interpreted anywhere in this class, so values
    /// other than -1 and 0 survive a load and save.
    /// </summary>
    public short ChargenpflichtModus { get; set; }

    public short NachweispflichtModus { get; set; }

    public short Bestandswirkung { get; set; }

    /// <summary>
    /// Plain nullable strings copied as stored. This class performs no lookup against other rows to
    /// keep the Kennzeichen and Bezeichnung in step.
    /// </summary>
    public string? StandardBelegartKennzeichen { get; set; }

    public string? StandardBelegartBezeichnung { get; set; }

    public short IstAutoVerarbeiten { get; set; }

    [SqlIgnoreProperty] public bool IstAutoVerarbeitenBool
    {
        get => IstAutoVerarbeiten == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstAutoVerarbeiten = -1;
            }
            else
            {
                IstAutoVerarbeiten = 0;
            }
        }
    }

    public short IstSammelbeleg { get; set; }

    [SqlIgnoreProperty] public bool IstSammelbelegBool
    {
        get => IstSammelbeleg == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstSammelbeleg = -1;
            }
            else
            {
                IstSammelbeleg = 0;
            }
        }
    }

    /// <summary>
    /// The attribute sits on its own line here, which changes nothing. MitTransporteinheitBool
    /// follows the same -1 or 0 rule as the other flags.
    /// </summary>
    public short MitTransporteinheit { get; set; }
    
    [SqlIgnoreProperty]
    public bool MitTransporteinheitBool
    {
        get => MitTransporteinheit == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                MitTransporteinheit = -1;
            }
            else
            {
                MitTransporteinheit = 0;
            }
        }
    }

    public short IstLagerumbuchung { get; set; }

    [SqlIgnoreProperty] public bool IstLagerumbuchungBool
    {
        get => IstLagerumbuchung == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstLagerumbuchung = -1;
            }
            else
            {
                IstLagerumbuchung = 0;
            }
        }
    }

    public short Anzeigeindex { get; set; }

    /// <summary>
    /// This column and MehrfachePalettenInBelegPosZulaessig below are separate, each with its own
    /// Bool companion. Setting one leaves the other untouched.
    /// </summary>
    public short MehrfachePalettenInBelegZulaessig { get; set; }

    [SqlIgnoreProperty] public bool MehrfachePalettenInBelegZulaessigBool
    {
        get => MehrfachePalettenInBelegZulaessig == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                MehrfachePalettenInBelegZulaessig = -1;
            }
            else
            {
                MehrfachePalettenInBelegZulaessig = 0;
            }
        }
    }

    public short MehrfachePalettenInBelegPosZulaessig { get; set; }

    [SqlIgnoreProperty] public bool MehrfachePalettenInBelegPosZulaessigBool
    {
        get => MehrfachePalettenInBelegPosZulaessig == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                MehrfachePalettenInBelegPosZulaessig = -1;
            }
            else
            {
                MehrfachePalettenInBelegPosZulaessig = 0;
            }
        }
    }

    /// <summary>
    /// AktivBool is false for any value other than -1, so a freshly constructed item, whose short
    /// defaults to 0, reads as not active until it is set.
    /// </summary>
    public short Aktiv { get; set; }

    [SqlIgnoreProperty] public bool AktivBool
    {
        get => Aktiv == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                Aktiv = -1;
            }
            else
            {
                Aktiv = 0;
            }
        }
    }

    public short NichtVorhandenePalettenZulaessig { get; set; }

    [SqlIgnoreProperty] public bool NichtVorhandenePalettenZulaessigBool
    {
        get => NichtVorhandenePalettenZulaessig == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                NichtVorhandenePalettenZulaessig = -1;
            }
            else
            {
                NichtVorhandenePalettenZulaessig = 0;
            }
        }
    }

    public short IstSonderBeleg { get; set; }

    [SqlIgnoreProperty] public bool IstSonderBelegBool
    {
        get => IstSonderBeleg == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstSonderBeleg = -1;
            }
            else
            {
                IstSonderBeleg = 0;
            }
        }
    }

    public short IstLagerplatzAenderbar { get; set; }

    [SqlIgnoreProperty] public bool IstLagerplatzAenderbarBool
    {
        get => IstLagerplatzAenderbar == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstLagerplatzAenderbar = -1;
            }
            else
            {
                IstLagerplatzAenderbar = 0;
            }
        }
    }

    public short IstNeuePaletteAnlegenZulaessig { get; set; }

    [SqlIgnoreProperty] public bool IstNeuePaletteAnlegenZulaessigBool
    {
        get => IstNeuePaletteAnlegenZulaessig == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstNeuePaletteAnlegenZulaessig = -1;
            }
            else
            {
                IstNeuePaletteAnlegenZulaessig = 0;
            }
        }
    }

    public short VorschlagLagerplatz { get; set; }

    [SqlIgnoreProperty] public bool VorschlagLagerplatzBool
    {
        get => VorschlagLagerplatz == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                VorschlagLagerplatz = -1;
            }
            else
            {
                VorschlagLagerplatz = 0;
            }
        }
    }

    public int GrundlageID { get; set; }

    public short IstKommissionierung { get; set; }

    [SqlIgnoreProperty] public bool IstKommissionierungBool
    {
        get => IstKommissionierung == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstKommissionierung = -1;
            }
            else
            {
                IstKommissionierung = 0;
            }
        }
    }

    public short IstPalettenFreigabe { get; set; }

    [SqlIgnoreProperty] public bool IstPalettenFreigabeBool
    {
        get => IstPalettenFreigabe == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstPalettenFreigabe = -1;
            }
            else
            {
                IstPalettenFreigabe = 0;
            }
        }
    }

    public short IstPPS { get; set; }

    [SqlIgnoreProperty] public bool IstPPSBool
    {
        get => IstPPS == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstPPS = -1;
            }
            else
            {
                IstPPS = 0;
            }
        }
    }

    public short IstPpsRueckmeldung { get; set; }

    [SqlIgnoreProperty] public bool IstPpsRueckmeldungBool
    {
        get => IstPpsRueckmeldung == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstPpsRueckmeldung = -1;
            }
            else
            {
                IstPpsRueckmeldung = 0;
            }
        }
    }

    public short IstPpsVerladungVK { get; set; }

    [SqlIgnoreProperty] public bool IstPpsVerladungVKBool
    {
        get => IstPpsVerladungVK == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstPpsVerladungVK = -1;
            }
            else
            {
                IstPpsVerladungVK = 0;
            }
        }
    }

    public string? MdeFolgeBelegart { get; set; }

    public short MitDialogUserFields { get; set; }

    [SqlIgnoreProperty] public bool MitDialogUserFieldsBool
    {
        get => MitDialogUserFields == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                MitDialogUserFields = -1;
            }
            else
            {
                MitDialogUserFields = 0;
            }
        }
    }

    public short IstAktiveCharge { get; set; }

    [SqlIgnoreProperty] public bool IstAktiveChargeBool
    {
        get => IstAktiveCharge == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstAktiveCharge = -1;
            }
            else
            {
                IstAktiveCharge = 0;
            }
        }
    }

    public int MaxMenge { get; set; }

    public short abaMitLadungstraeger { get; set; }

    [SqlIgnoreProperty] public bool abaMitLadungstraegerBool
    {
        get => abaMitLadungstraeger == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                abaMitLadungstraeger = -1;
            }
            else
            {
                abaMitLadungstraeger = 0;
            }
        }
    }

    public short IstChargenWareneinsatz { get; set; }

    [SqlIgnoreProperty] public bool IstChargenWareneinsatzBool
    {
        get => IstChargenWareneinsatz == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstChargenWareneinsatz = -1;
            }
            else
            {
                IstChargenWareneinsatz = 0;
            }
        }
    }

    public short IstZeitErfassung { get; set; }

    [SqlIgnoreProperty] public bool IstZeitErfassungBool
    {
        get => IstZeitErfassung == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstZeitErfassung = -1;
            }
            else
            {
                IstZeitErfassung = 0;
            }
        }
    }

    public string? InfoLabel1 { get; set; }

    public string? InfoField1 { get; set; }

    public short IstInfoField1Aenderbar { get; set; }

    [SqlIgnoreProperty] public bool IstInfoField1AenderbarBool
    {
        get => IstInfoField1Aenderbar == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstInfoField1Aenderbar = -1;
            }
            else
            {
                IstInfoField1Aenderbar = 0;
            }
        }
    }

    public string? InfoLabel2 { get; set; }

    public string? InfoField2 { get; set; }

    public short IstInfoField2Aenderbar { get; set; }

    [SqlIgnoreProperty] public bool IstInfoField2AenderbarBool
    {
        get => IstInfoField2Aenderbar == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstInfoField2Aenderbar = -1;
            }
            else
            {
                IstInfoField2Aenderbar = 0;
            }
        }
    }

    public short IstMDEBelegNichtSpeichern { get; set; }

    [SqlIgnoreProperty] public bool IstMDEBelegNichtSpeichernBool
    {
        get => IstMDEBelegNichtSpeichern == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstMDEBelegNichtSpeichern = -1;
            }
            else
            {
                IstMDEBelegNichtSpeichern = 0;
            }
        }
    }

    /// <summary>
    /// Unlike the next column, IstLagerBestandAnzeigeDialog has no Bool companion. Callers read the
    /// raw short and must apply the -1 rule themselves if it holds a flag.
    /// </summary>
    public short IstLagerBestandAnzeigeDialog { get; set; }

    public short IstLagerBestandAnzeigeInMengeFeld { get; set; }

    [SqlIgnoreProperty] public bool IstLagerBestandAnzeigeInMengeFeldBool
    {
        get => IstLagerBestandAnzeigeInMengeFeld == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstLagerBestandAnzeigeInMengeFeld = -1;
            }
            else
            {
                IstLagerBestandAnzeigeInMengeFeld = 0;
            }
        }
    }

    public short MitPruefungAeltestesVerfallsdatum { get; set; }

    [SqlIgnoreProperty] public bool MitPruefungAeltestesVerfallsdatumBool
    {
        get => MitPruefungAeltestesVerfallsdatum == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                MitPruefungAeltestesVerfallsdatum = -1;
            }
            else
            {
                MitPruefungAeltestesVerfallsdatum = 0;
            }
        }
    }

    public short MitMHDListeBeiArtikelEingabe { get; set; }

    [SqlIgnoreProperty] public bool MitMHDListeBeiArtikelEingabeBool
    {
        get => MitMHDListeBeiArtikelEingabe == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                MitMHDListeBeiArtikelEingabe = -1;
            }
            else
            {
                MitMHDListeBeiArtikelEingabe = 0;
            }
        }
    }

    public string? DefaultEmpfaenger { get; set; }

    /// <summary>
    /// The int? columns such as PruefPalInBest, PalInPalWirkung and DefaultZiellagerplatzID stay
    /// null when unset. Plain int columns such as MengeArt default to 0, so for those an unset
    /// value cannot be told apart from a stored 0.
    /// </summary>
    public int? PruefPalInBest { get; set; }

    public string? DefaultLadungstraeger { get; set; }

    public short MitPalettenPicken { get; set; }

    [SqlIgnoreProperty] public bool MitPalettenPickenBool
    {
        get => MitPalettenPicken == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                MitPalettenPicken = -1;
            }
            else
            {
                MitPalettenPicken = 0;
            }
        }
    }

    public int? PalInPalWirkung { get; set; }

    public int MengeArt { get; set; }

    /// <summary>
    /// Although it is named like the flag columns, this is an int with no Bool companion. It is
    /// kept and returned as a raw number.
    /// </summary>
    public int IstLagerbestandPruefen { get; set; }

    public int? DefaultZiellagerplatzID { get; set; }

    public short MitUnterschrift { get; set; }

    [SqlIgnoreProperty] public bool MitUnterschriftBool
    {
        get => MitUnterschrift == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                MitUnterschrift = -1;
            }
            else
            {
                MitUnterschrift = 0;
            }
        }
    }

    /// <summary>
    /// MitPreis is a short with no Bool companion, unlike the flag columns around it.
    /// </summary>
    public short MitPreis { get; set; }

    /// <summary>
    /// Nullable flag, so three states: unset, true and false.
    /// </summary>
    public short? MitChargenAnalysen { get; set; }

    /// <summary>
    /// Null stays null in both directions, and -1 reads true. Every other non-null value, 1
    /// included, reads false, and the setter writes only -1, 0 or null.
    /// </summary>
    [SqlIgnoreProperty] public bool? MitChargenAnalysenBool
    {
        // The null test must come first. Comparing a null short? with -1 yields false, which would
        // report false and lose the unset state.
        get => MitChargenAnalysen == null ? null : MitChargenAnalysen == Convert.ToInt32(-1);
        set
        {
            if (value == null)
            {
                MitChargenAnalysen = null;
                return;
            }
            // The null case has already returned, so the cast only ever sees true or false here.
            if ((bool)value)
            {
                MitChargenAnalysen = -1;
                return;
            }
            MitChargenAnalysen = 0;
        }
    }

    public short StammdatenAendern { get; set; }

    [SqlIgnoreProperty] public bool StammdatenAendernBool
    {
        get => StammdatenAendern == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                StammdatenAendern = -1;
            }
            else
            {
                StammdatenAendern = 0;
            }
        }
    }

    public short OnlineEtikettierung { get; set; }

    [SqlIgnoreProperty] public bool OnlineEtikettierungBool
    {
        get => OnlineEtikettierung == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                OnlineEtikettierung = -1;
            }
            else
            {
                OnlineEtikettierung = 0;
            }
        }
    }

    public short IstSollBeleg { get; set; }

    [SqlIgnoreProperty] public bool IstSollBelegBool
    {
        get => IstSollBeleg == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstSollBeleg = -1;
            }
            else
            {
                IstSollBeleg = 0;
            }
        }
    }

    public int SollBelegBrowserID { get; set; }

    public short IstFalscheArtikelZulaessig { get; set; }

    [SqlIgnoreProperty] public bool IstFalscheArtikelZulaessigBool
    {
        get => IstFalscheArtikelZulaessig == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstFalscheArtikelZulaessig = -1;
            }
            else
            {
                IstFalscheArtikelZulaessig = 0;
            }
        }
    }

    /// <summary>
    /// MitSollChargen, SelektionSollBelege and SelektionSollBelegPositionen are int columns with no
    /// Bool companion. Their values are used as raw numbers, and no range is enforced in this
    /// class.
    /// </summary>
    public int MitSollChargen { get; set; }

    public int SelektionSollBelege { get; set; }

    public int SelektionSollBelegPositionen { get; set; }

    public short IstSollPositionenZusammenfassen { get; set; }

    [SqlIgnoreProperty] public bool IstSollPositionenZusammenfassenBool
    {
        get => IstSollPositionenZusammenfassen == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstSollPositionenZusammenfassen = -1;
            }
            else
            {
                IstSollPositionenZusammenfassen = 0;
            }
        }
    }

    /// <summary>
    /// MaxAnzahlPositionen and MinAnzahlPositionen are independent ints that default to 0. This
    /// class does not relate them to each other or to the Positionen of any MdeBeleg.
    /// </summary>
    public int MaxAnzahlPositionen { get; set; }

    public int MinAnzahlPositionen { get; set; }

    public short GesperrteLagerplaetzeZulaessig { get; set; }

    [SqlIgnoreProperty] public bool GesperrteLagerplaetzeZulaessigBool
    {
        get => GesperrteLagerplaetzeZulaessig == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                GesperrteLagerplaetzeZulaessig = -1;
            }
            else
            {
                GesperrteLagerplaetzeZulaessig = 0;
            }
        }
    }

    public short IstVersandVK { get; set; }

    [SqlIgnoreProperty] public bool IstVersandVKBool
    {
        get => IstVersandVK == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstVersandVK = -1;
            }
            else
            {
                IstVersandVK = 0;
            }
        }
    }

    /// <summary>
    /// None of the mode columns from here on has a Bool companion. The short? ones, such as
    /// PpsLagerplatzFestlegen and ZielbelegFortsetzenModus, can be null when unset, while plain
    /// short ones, such as ScanModus and MengeAenderbarModus, default to 0.
    /// </summary>
    public short? PpsLagerplatzFestlegen { get; set; }

    public short? ZielbelegFortsetzenModus { get; set; }

    public int MitZielLagerAbfrage { get; set; }

    public short? SeriennummernWareneinsatzModus { get; set; }

    public short? OnlineKommissionierungModus { get; set; }

    public short? AnzeigeGruppe { get; set; }

    public short ScanModus { get; set; }

    public int VersandVKBrowserID { get; set; }

    public short OnlineProduktionModus { get; set; }

    public short SollVersandeinheitenModus { get; set; }

    public short SollSeriennummernModus { get; set; }

    public short ToleranzPruefung { get; set; }

    public short? ArtikelZuLagerplatzModus { get; set; }

    public short? SollbelegSperrModus { get; set; }

    public short MengeAenderbarModus { get; set; }

    public short IstPositionAutoBestaetigen { get; set; }

    [SqlIgnoreProperty] public bool IstPositionAutoBestaetigenBool
    {
        get => IstPositionAutoBestaetigen == Convert.ToInt32(-1);
        set
        {
            if (value)
            {
                IstPositionAutoBestaetigen = -1;
            }
            else
            {
                IstPositionAutoBestaetigen = 0;
            }
        }
    }

    public short FreigabeStatusZulaessigModus { get; set; }

    public short? ChargenAnalysenModus { get; set; }

    public short? ZeiterfassungModus { get; set; }

    public short? MengenVorschlagModus { get; set; }

    public short? ZiellagerAbfrageModus { get; set; }

    public short? Collipflicht { get; set; }

    public int? DefaultEntnahmeLagerplatzID { get; set; }

    public string? LabelCaptionSearchField { get; set; }

    public short SollChargenModus { get; set; }

    public short MultiBelegModus { get; set; }

    public short LadungstraegerAbfrageModus { get; set; }

    public short LadungstraegerAbfrageModusPosition { get; set; }

    public short OnlineAbfBelegModus { get; set; }

    public short OnlineAbfBelegModusTage { get; set; }


    /// <summary>
    /// Nullable flag handled like MitChargenAnalysen.
    /// </summary>
    public short? IstEmpfaengerAutoBestaetigen { get; set; }

    /// <summary>
    /// Same three-state mapping as MitChargenAnalysenBool: null stays null, -1 is true, and every
    /// other value is false. The setter writes back -1, 0 or null.
    /// </summary>
    [SqlIgnoreProperty] public bool? IstEmpfaengerAutoBestaetigenBool
    {
        get => IstEmpfaengerAutoBestaetigen == null ? null : IstEmpfaengerAutoBestaetigen == Convert.ToInt32(-1);
        set
        {
            if (value == null)
            {
                IstEmpfaengerAutoBestaetigen = null;
                return;
            }
            if ((bool)value)
            {
                IstEmpfaengerAutoBestaetigen = -1;
                return;
            }
            IstEmpfaengerAutoBestaetigen = 0;
        }
    }


    public string? PositionInfoDetailAnzeige { get; set; }

    public string? BelegInfoDetailAnzeige { get; set; }

    public short? OnlinekommissionierungMasterModus { get; set; }

    public string? DefaultLadungstraegerMaster { get; set; }

    /// <summary>
    /// MemberwiseClone copies fields one level deep. The short, int and string values are
    /// independent afterwards, but Eigenschaften, Favoriten, Artikeln and AnzeigeGruppeItem still
    /// refer to the same objects. Adding an entry to the clone's Eigenschaften or Favoriten
    /// therefore also changes the original, so replace those members on the clone if the copies
    /// must diverge.
    /// </summary>
    public MdeBelegartenItem Clone()
    {
        return (MdeBelegartenItem) MemberwiseClone();
    }
}
