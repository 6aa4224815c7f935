/*
 * Holds print settings for a report and merges one set into another. OverwriteFrom lets another
 * config's non-empty values win, InitFromIfEmpty fills only blanks, and IsValid requires a
 * printer, a report and a positive quantity.
 */
using System.Collections.Generic;

namespace belnetor.Shared.Data {
public class DruckConfig
    {
    private string _printer2;
    private string _printer3;

    public string Report { get; set; }
    public short? Quantity { get; set; }
    public bool Kopie { get; set; }
    public string Printer { get; set; }
    /// <summary>
    /// Falls back to Printer when no second printer is set: Printer "A" with a blank _printer2
    /// yields "A". Printer3 works the same way.
    /// </summary>
    public string Printer2 { get => string.IsNullOrWhiteSpace(_printer2) ? Printer : _printer2; set => _printer2 = value; }
    public string Printer3 { get => string.IsNullOrWhiteSpace(_printer3) ? Printer : _printer3; set => _printer3 = value; }
    public string Papierschacht1 { get; set; }
    public string Papierschacht2 { get; set; }
    public string Papierschacht3 { get; set; }
    public bool? Preview { get; set; }
    public string Language { get; set; }
    public string Variante { get; set; }


    public bool IsValid
        {
        get
            {
            if (string.IsNullOrWhiteSpace(Printer)) return false;
            else if (string.IsNullOrWhiteSpace(Report)) return false;
            else if (!(Quantity > 0)) return false;
            else return true;
            }
        }

    public DruckConfig Clone()
        {
        // Shallow field copy, which includes the _printer2 and _printer3 backing fields.
        return (DruckConfig)MemberwiseClone();
        }

    public void OverwriteFrom(DruckConfig config)
        {
        if (!string.IsNullOrWhiteSpace(config.Printer))
            {
            // Trays are copied together with the printer, even when they are empty, and never on
            // their own.
            Printer = config.Printer;
            Papierschacht1 = config.Papierschacht1;
            Papierschacht2 = config.Papierschacht2;
            Papierschacht3 = config.Papierschacht3;
            }
        if (!string.IsNullOrWhiteSpace(config.Report)) Report = config.Report;
        if (config.Quantity > 0) Quantity = config.Quantity;
        }
    public void InitFromIfEmpty(DruckConfig config)
        {
        if (string.IsNullOrWhiteSpace(Printer))
            {
            Printer = config.Printer;
            Papierschacht1 = config.Papierschacht1;
            Papierschacht2 = config.Papierschacht2;
            Papierschacht3 = config.Papierschacht3;
            }
        if (string.IsNullOrWhiteSpace(Report)) Report = config.Report;
        // Both null and 0 count as empty here.
        if (Quantity.GetValueOrDefault() == 0) Quantity = config.Quantity;
        }

    public string ExportPdfFileName { get; set; }
    public bool PrintAsynch { get; set; } = false;


    }
}
