/*
 * Turns a scanned 22-character code into a WaageCommandRequest, sends it to the server's
 * /api/waage/command endpoint and returns the server's WaageReply. The code has fixed positions:
 * characters 0–3 are not read, 4–6 hold the Waage number, 7–9 the Modus, 10–12 the print and memo
 * flags, and 13–21 a nine-digit value whose meaning depends on the Modus. HandleUserInput parses
 * the code and answers invalid codes and InitWaage locally. For the remaining commands it fills in
 * the connection name and, if requested, a memo before posting. Parse and transport errors come
 * back as a WaageReply of type Error instead of being thrown.
 */
using System;
using System.Threading.Tasks;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Views;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
    /// <summary>
    /// Thrown only by FromBarCode when a numeric section cannot be parsed. HandleUserInput catches
    /// it, so its prefixed message ends up in the Error reply.
    /// </summary>
    public class WaageCommandParserException : ArgumentException
    {
        public WaageCommandParserException(string message) : base("Parse Error:"+message)
        {
        }
    }

    // ${ident:4,0n}${waage:3,0n}${modus:3,0n}${druck_memo:3,0n}${prot_nr/tara/anz_ref:9,0n}

    public class WaageCommandRequest
    {
        /// <summary>
        /// Set by HandleUserInput from the selected connection, not from the scanned code.
        /// </summary>
        public string ConnectionName { get; set; }
        public int WaageId { get; set; }
        public WaageCommand Command { get; set; }
        public bool WithPrint { get; set; }
        /// <summary>
        /// Filled only for Modus "001".
        /// </summary>
        public int ProtocolId { get; set; }
        public string Memo { get; set; }
        public bool WithMemo { get; set; }
        public string MachineId { get; set; }
        public long MdeBelId { get; set; }
        public int MdeBelPosId { get; set; }
        /// <summary>
        /// Filled from the code for Modus "09x", and for Wiegen it is overwritten by the tara value
        /// passed to HandleUserInput.
        /// </summary>
        public decimal TaraGewicht { get; set; }
        /// <summary>
        /// Filled only for Modus "007".
        /// </summary>
        public int ReferenzAnzahl { get; set; }
        public string ReferenzGewichtId { get; set; }

        /// <summary>
        /// Returns null for null, blank or any input whose length is not 22. A well-formed code
        /// with an unlisted Modus returns a request whose Command is the enum's default value.
        /// Example: "0008001001000000000123" gives WaageId 1, Modus "001" (Wiegen), flags 1 (print
        /// only) and ProtocolId 123.
        /// </summary>
        public static WaageCommandRequest FromBarCode(string input)
        {
            if (!string.IsNullOrWhiteSpace(input) && input.StartsWith(input) && input.Length == 22)
            {
                //0123456789
                //IdentWaageModusPrinterProtokoll
                //008 000 000 000 000 000 000 0
                var request = new WaageCommandRequest();
                if (!int.TryParse(input.Substring(4, 3), out var waageId)) throw new WaageCommandParserException(AppResources.ErrWaageIntWaageNrNotFound);
                request.WaageId = waageId;

                // The flags are a bit set: 1 requests a print and 2 requests a memo, so "003" asks
                // for both.
                if (!int.TryParse(input.Substring(10, 3), out var flags)) throw new WaageCommandParserException(AppResources.ErrWaageParameterDruckMemo); ;
                request.WithPrint = (flags & 1) == 1;
                request.WithMemo = (flags & 2) == 2;

                var modus = input.Substring(7, 3);
                if (modus == "000") request.Command = WaageCommand.InitWaage;
                if (modus == "001")
                {
                    request.Command = WaageCommand.Wiegen;
                    if (!int.TryParse(input.Substring(13, 9), out var protokollNr)) throw new WaageCommandParserException(AppResources.ErrWaageProtokollNrNotFound);
                    request.ProtocolId = protokollNr;
                }

                if (modus == "002")
                {
                    request.Command = WaageCommand.Zuwiegen;
                }

                if (modus == "003") request.Command = WaageCommand.Zaehlen;
                if (modus == "007")
                {
                    request.Command = WaageCommand.ReferenzAnzahl;
                    if (!int.TryParse(input.Substring(13, 9), out var cntRef)) throw new WaageCommandParserException(AppResources.ErrWaageRefAnzahlNotFound);
                    request.ReferenzAnzahl = cntRef;
                }

                if (modus == "008") request.Command = WaageCommand.OpenWaageStatus;
                // The third Modus digit is the number of decimal places in the tara value. For
                // example Modus "092" with value "000001250" gives 1250 / 10^2 = 12.50.
                if (modus.StartsWith("09"))
                {
                    request.Command = WaageCommand.Tara;
                    if (!int.TryParse(modus.Substring(2, 1), out var dezimalstellen)) throw new WaageCommandParserException(AppResources.ErrWaageTaraNoDezimalstellen);
                    if (!int.TryParse(input.Substring(13, 9), out var tara)) throw new WaageCommandParserException(AppResources.ErrWaageTaraNoValue); ;
                    request.TaraGewicht = ((decimal)tara) / (decimal)Math.Pow(10, dezimalstellen);
                }

                if (modus == "100")
                {
                    ; request.Command = WaageCommand.Tarieren;
                }

                return request;
            }
            return null;
        }
    }

    public class GewichtLesenReply
    {
        public int FehlerCode { get; set; }
        public bool InBewegung { get; set; }
        public bool BruttoNegativ { get; set; }
        public string Datum { get; set; }
        public string Zeit { get; set; }
        public int IdentNummer { get; set; }
        public int WaagenNummer { get; set; }
        public decimal Bruttogewicht { get; set; }
        public decimal Taragewicht { get; set; }
        public decimal Nettogewicht { get; set; }
        public string Einheit { get; set; }
        public string Taracode { get; set; }
        public int Waegebereich { get; set; }
        public int TerminalNr { get; set; }
        public int Pruefziffer { get; set; }
        public string Input { get; set; }
        public int ProtokollId { get; internal set; }
        public int WaageId { get; internal set; }
        public decimal ReferenzGewicht { get; set; }
        public string ReferenzGewichtId { get; set; }
        public decimal Anzahl { get; set; }
    }

    public class WaageReply
    {
        public string Request { get; set; }
        public string Reply { get; set; }
        public string Message { get; set; }
        public WaageMessageType MessageType { get; set; }
        public GewichtLesenReply GewichtLesenReply { get; set; }

        /// <summary>
        /// Only MessageType and Message are set, so Request, Reply and GewichtLesenReply stay null.
        /// </summary>
        public static WaageReply FromException(Exception ex)
        {
            return new WaageReply()
            {
                MessageType = WaageMessageType.Error,
                Message = ex.Message
            };
        }
    }

    public class WaageService : BaseDataProvider
    {

        public WaageService(INavigation navigation) : base(navigation)
        {
        }

        /// <summary>
        /// Returns a Unknown reply without contacting the server when the code cannot be parsed.
        /// The tara argument is used only for Wiegen. Any exception, including a parse error or a
        /// missing selected connection, becomes an Error reply.
        /// </summary>
        public async Task<WaageReply> HandleUserInput(string input, decimal tara)
        {
            try
            {
                var request = WaageCommandRequest.FromBarCode(input);
                if (request == null) return await Task.FromResult(new WaageReply { MessageType = WaageMessageType.Unknown });

                if (request.Command == WaageCommand.Wiegen) request.TaraGewicht = tara;
                // InitWaage is answered here with a zero net weight, so the scanned text yields no
                // quantity.
                if (request.Command == WaageCommand.InitWaage) return await Task.FromResult(new WaageReply {MessageType = WaageMessageType.Message, GewichtLesenReply = new GewichtLesenReply(){Nettogewicht = Decimal.Zero}});

                request.ConnectionName = SettingsService.SelectedConnection.Name;
                // The memo is collected before the request is posted. The page's ClosedTask must
                // be a Task<string>, otherwise the cast throws and an Error reply is returned.
                if (request.WithMemo)
                {
                    var page = new MemoPage(SettingsService) { IsEditMode = true, Title1 = AppResources.CaptionWiegungMemo, Title2 = "" };
                    await Navigation.PushAsync(page);
                    request.Memo = await (Task<string>)page.ClosedTask;
                }
                return await InvokeCommand(request);
            }
            catch (Exception ex)
            {
                return new WaageReply()
                {
                    MessageType = WaageMessageType.Error, Message = ex.Message
                };
            }
        }

        /// <summary>
        /// InvokeCommand at Server: OpenWaage, Tarieren, Zaehlen, Wiegen, Zuwiegen, ReferenzAnzahl, Tara
        /// </summary>
        private async Task<WaageReply> InvokeCommand(WaageCommandRequest request)
        {
            try
            {
                var endPoint = SettingsService.Host + "/api/waage/command";
                return await HttpRequestProvider.PostAsync<WaageReply>(endPoint, request);
            }
            catch (Exception ex)
            {
                return new WaageReply()
                {
                    MessageType = WaageMessageType.Error, Message = ex.Message
                };
            }
        }


    }

}
