/*
 * Holds print settings (printer, language, document flags, copy count, preview, async) and merges
 * them with another instance: OverwriteFrom lets the other's non-empty Printer and Quantity win,
 * and InitFromIfEmpty only fills blanks here.
 */
namespace belnetor.Sage100.Integration.Print
{
    public class DruckConfigLager
    {
        public string Printer { get; set; }
        public string Language { get; set; }
        public bool Lagerauftrag { get; set; } = false;
        public bool Warenbegleitschein { get; set; } = false;
        public bool LagerauftragKumuliert { get; set; } = false;
        public bool WarenbegleitscheinKumuliert { get; set; } = false;
        public short? Quantity { get; set; } = 1;
        public bool? Preview { get; set; } = false;
        public bool PrintAsynch { get; set; } = false;
        public bool IsValid
        {
            get
            {
                if (string.IsNullOrWhiteSpace(Printer)) return false;
                // A null Quantity also fails, since null > 0 is false.
                if (!(Quantity > 0)) return false;

                return true;
            }
        }

        public DruckConfigLager Clone()
        {
            return (DruckConfigLager)this.MemberwiseClone();
        }
        public void OverwriteFrom(DruckConfigLager config)
        {
            if (!string.IsNullOrWhiteSpace(config.Printer)) Printer = config.Printer;
            // A null or zero Quantity in config keeps the current one.
            if ((int?)config.Quantity > 0) Quantity = config.Quantity;
        }
        public void InitFromIfEmpty(DruckConfigLager config)
        {
            if (string.IsNullOrWhiteSpace(Printer)) Printer = config.Printer;
            // Null and 0 both count as empty, and config's value is copied even if it is empty
            // too.
            if (Quantity.GetValueOrDefault() == 0) Quantity = config.Quantity;
        }
    }
}
