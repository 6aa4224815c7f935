/*
 * Represents one framework contract together with its user-defined fields, which are kept under
 * the class name Rahmenvertrag. The type is stored as a normalised code. ErfassungsArt is derived
 * from that code on every read rather than stored, so both always agree.
 */
using System;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities;

public class RahmenvertragItem : UserDefinedFieldEntityBase
{
    private short _mandant;
    private int _id;
    private string _typ;
    private string _matchcode;
    private string _bezeichnung1;
    private string _bezeichnung2;
    private string _artikelnummer;
    private int _auspraegungId;
    private string _kto;

    #region Properties

    public override string UserDefinedFieldsClassName => "Rahmenvertrag";

    public short Mandant
    {
        get => _mandant;

        set => _mandant = value;
    }

    public int Id
    {
        get => _id;
        set => _id = value;
    }

    /// <summary>
    /// Only 'VK' and 'EK' are kept, compared case-insensitively. 'vk' becomes 'VK' and 'Ek' becomes
    /// 'EK', while null, empty or any other text such as 'XX' becomes an empty string. Before the
    /// first assignment the getter returns null.
    /// </summary>
    public string Typ
    {
        get => _typ;
        set
        {
            if (string.IsNullOrEmpty(value))
            {
                _typ = "";
            }
            else
            {
                switch (value.ToUpper())
                {
                    case "VK":
                        _typ = "VK";
                        break;
                    case "EK":
                        _typ = "EK";
                        break;
                    default:
                        _typ = "";
                        break;
                }
            }
        }
    }

    public string Matchcode
    {
        get => _matchcode;
        set => _matchcode = value;
    }

    public string Bezeichnung1
    {
        get => _bezeichnung1;
        set => _bezeichnung1 = value;
    }

    public string Bezeichnung2
    {
        get => _bezeichnung2;
        set => _bezeichnung2 = value;
    }

    public string Artikelnummer
    {
        get => _artikelnummer;
        set => _artikelnummer = value;
    }

    public int AuspraegungId
    {
        get => _auspraegungId;
        set => _auspraegungId = value;
    }

    public string Kto
    {
        get => _kto;
        set => _kto = value;
    }

    [SqlIgnoreProperty]
    public Erfassungsart ErfassungsArt
    {
        // Follows the Typ setter: 'VK' gives Verkauf, 'EK' gives Einkauf, and an unset or empty
        // type gives Unbekannt. It is marked SqlIgnoreProperty, unlike the stored fields, and has
        // no setter.
        get
        {
            if (string.IsNullOrEmpty(_typ))
            {
                return Erfassungsart.Unbekannt;
            }
            else
            {
                switch (_typ.ToUpper())
                {
                    case "VK":
                        return Erfassungsart.Verkauf;
                    case "EK":
                        return Erfassungsart.Einkauf;
                    default:
                        return Erfassungsart.Unbekannt;
                }
            }
        }
    }

    /// <summary>
    /// Hält die Wertelisten der Benutzerdefinierten Felder - Wird im Konstruktor gesetzt
    /// </summary>
    [SqlIgnoreProperty]
    public override UserDefinedFieldsCollection UserDefinedFields { get; set; } = new("Rahmenvertrag");

    #endregion

}
