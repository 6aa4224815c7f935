/*
 * Front end for one configured scale: simple commands go straight to the communication provider,
 * while weighing and counting combine a provider reading with earlier log records and write a new
 * ProtokollItem. Each logged reply gets the new record's ProtokollId and this scale's WaageId, so
 * later calls can refer back to it. Counting looks up a record carrying a reference piece weight,
 * as ReferenzAnzahl writes. Provider notifications are re-raised as NotificationRecieved, and the
 * ShowStatus/StopNotifyStatus flag decides the Cancel the provider sees.
 */
using System;
using System.Threading;
using belnetor.Data;

namespace belnetor.Waage.Core;

public class Waage
{
    private readonly int _waageId;
    private readonly int _waageNummer;
    private readonly string _benutzer;
    private readonly decimal _maxGewicht;
    private readonly string _masseneinheit;
    private readonly short _decimalstellen;

    protected ICommunicationProvider _commProvider;
    /// <summary>
    /// Replaced by ProtokollLoggerMock when none is given, so the weighing code never checks it for
    /// null.
    /// </summary>
    protected IWaageProtokollLogger _logger;

    /// <summary>
    /// Set by ShowStatus, cleared by StopNotifyStatus; its inverse becomes Cancel on each forwarded
    /// notification.
    /// </summary>
    private bool _notifyStatus = false;
    public event NotificationRecievedDelegate? NotificationRecieved;
     
    public int WaageId => _waageId;
    public int WaageNummer => _waageNummer;
    public string Benutzer => _benutzer;
    public decimal MaxGewicht => _maxGewicht;
    public string Masseneinheit => _masseneinheit;
    public short Decimalstellen => _decimalstellen;
    public string? TransferPath { get; set; }
    public FtpConnection FtpConnection { get; internal set; }
    public TCPIPConnection TCPIPConnection { get; internal set; }
    public bool Memo { get; set; }
    public bool Etikett { get; set; }

    /// <summary>
    /// WaageNummer comes from the provider, so the provider must already be created; the
    /// constructor also subscribes to its notifications.
    /// </summary>
    public Waage(string benutzer, int waageId, decimal maxGewicht, string? masseeneinheit, short decimalstellen,
     ICommunicationProvider commProvider, IWaageProtokollLogger? logger)
    {
        _benutzer = benutzer;
        _commProvider = commProvider ?? throw new ArgumentNullException("Communication Provider Required!");
        _logger = logger;
        _waageNummer = commProvider.WaageNummer;
        _waageId = waageId;
        _maxGewicht = maxGewicht;
        _decimalstellen = decimalstellen;
        _masseneinheit = masseeneinheit;
        if (_logger == null)
            _logger = new ProtokollLoggerMock();
        _commProvider.OnNotificationRecieved += CommProvider_OnDataRecieved;
    }

    /// <summary>
    /// Handlers run first; afterwards Cancel is overwritten to true unless status notification is
    /// on, whatever a handler assigned.
    /// </summary>
    private void CommProvider_OnDataRecieved(object sender, WaageEventArgs e)
    {
        NotificationRecieved?.Invoke(this, e);
        e.Cancel = !_notifyStatus;
    }

    public WaageReply Tara(decimal taraGewicht)
    {
        return _commProvider.Tara(taraGewicht);
    }

    public WaageReply TaraAusgleich()
    {
        return _commProvider.TaraAusgleich();
    }

    /// <summary>
    /// Weighs a known number of pieces to set a reference piece weight, logged with ReferenceId 0.
    /// Example: net 2.5 with anzahl 50 gives 0.05 per piece; an anzahl of zero makes the decimal
    /// division throw DivideByZeroException.
    /// </summary>
    public WaageReply ReferenzAnzahl(decimal anzahl, string? referenzGewichtId, bool mitDruck)
    {
        WaageReply? retVal = _commProvider.Wiegen();
        if (retVal.MessageType == MessageType.Error)
            return retVal;
        retVal.GewichtLesenReply.Anzahl = anzahl;
        retVal.GewichtLesenReply.ReferenzGewicht = retVal.GewichtLesenReply.Nettogewicht / anzahl;
        retVal.GewichtLesenReply.ReferenzGewichtId = referenzGewichtId;
        ProtokollItem protItem = GewichtReplyToProtokollItem(retVal.GewichtLesenReply);
        protItem.ReferenceId = 0;
        protItem.DruckEtikett = mitDruck;
        // Replaces the reply.Input set by GewichtReplyToProtokollItem with the full reply text.
        protItem.Response = retVal.Reply.ToString();
        _logger.Log(protItem);
        // Copies the item's ProtokollId after Log has run; the int Log returns is not used.
        retVal.GewichtLesenReply.ProtokollId = protItem.ProtokollId;
        retVal.GewichtLesenReply.WaageId = WaageId;
        return retVal;
    }

    /// <summary>
    /// Counts pieces from the current net weight and the stored reference piece weight. Example:
    /// reference 0.05 and net 3.01 give Anzahl 60.2, unrounded. A missing reference or a zero
    /// reference weight comes back through WaageReply.FromException instead of being thrown, and
    /// the new record points at the reference record through ReferenceId.
    /// </summary>
    public WaageReply Zaehlen(string? referenzGewichtId, bool mitDruck, string memo, string machineId, long mdeBelId, int mdeBelPosId)
    {
        ProtokollItem referenceItem = _logger.GetProtokollItemByReferenzGewicht(referenzGewichtId);
        if (referenceItem == null)
        {
            return WaageReply.FromException(new
            ArgumentNullException(String.Format(Resource1.ErrZaehlenReferenceNotFound, referenzGewichtId)));
        }

        WaageReply? retVal = _commProvider.Wiegen();
        if (retVal.MessageType == MessageType.Error)
            return retVal;
        retVal.GewichtLesenReply.ReferenzGewicht = referenceItem.GewichtLesenReply.ReferenzGewicht;
        retVal.GewichtLesenReply.ReferenzGewichtId = referenzGewichtId;
        if (retVal.GewichtLesenReply.ReferenzGewicht == decimal.Zero)
            return WaageReply.FromException(new DivideByZeroException());
        retVal.GewichtLesenReply.Anzahl = retVal.GewichtLesenReply.Nettogewicht / retVal.GewichtLesenReply.ReferenzGewicht;
        ProtokollItem protItem = GewichtReplyToProtokollItem(retVal.GewichtLesenReply);
        protItem.ReferenceId = referenceItem.ProtokollId;
        protItem.DruckEtikett = mitDruck;
        protItem.Memo = memo;
        protItem.MachineId = machineId;
        protItem.MdeBelId = mdeBelId;
        protItem.MdeBelPosId = mdeBelPosId;
        protItem.Response = retVal.Reply.ToString();
        _logger.Log(protItem);
        retVal.GewichtLesenReply.ProtokollId = protItem.ProtokollId;
        retVal.GewichtLesenReply.WaageId = WaageId;
        return retVal;
    }

    /// <summary>
    /// Weighs and logs one reading. With protokollId above zero that record's gross weight is sent
    /// as tare first, so the net is the change since then; a missing record throws instead of
    /// returning an error reply.
    /// </summary>
    public WaageReply Wiegen(bool mitDruck, int protokollId, string memo, string machineId, long mdeBelId, int mdeBelPosId)
    {
        ProtokollItem? referenceItem =null;
        if (protokollId > 0)
        {
            referenceItem = _logger.GetProtokollItem(protokollId);
            if (referenceItem == null)
                throw new ArgumentException(string.Format(Resource1.ErrProtokollRecordNotFound, protokollId));

            WaageReply taraReply = Tara(referenceItem.GewichtLesenReply.Bruttogewicht);
            if (taraReply.MessageType == MessageType.Error)
                return taraReply;
        }

        WaageReply? retVal = _commProvider.Wiegen();
        if (retVal.MessageType == MessageType.Error)
            return retVal;

        // A negative net without a reference is refused rather than logged; negative ids match
        // neither check and are logged as given.
        if (retVal.GewichtLesenReply.Nettogewicht < decimal.Zero && protokollId == 0)
            throw new ArgumentOutOfRangeException(string.Format(Resource1.ErrNettoNegativ));

        // A negative net after taring with the old gross means material was removed: the tare is
        // cleared, the scale read again untared, and the net recomputed as old gross minus new
        // gross.
        if (retVal.GewichtLesenReply.Nettogewicht < decimal.Zero && protokollId > 0)
        {
            if (protokollId > 0)
            {
                decimal bruttogewicht = referenceItem.GewichtLesenReply.Bruttogewicht;
                _commProvider.TaraLoeschen();
                retVal = _commProvider.Wiegen();
                if (retVal.MessageType == MessageType.Error)
                    return (retVal);
                // With a zero reference gross the untared reading is logged unchanged.
                if (bruttogewicht != decimal.Zero)
                {
                    // Example: reference gross 12.0, new gross 9.5, so net = 2.5.
                    retVal.GewichtLesenReply.Nettogewicht = bruttogewicht - retVal.GewichtLesenReply.Bruttogewicht;
                }
                ProtokollItem protItem2 = GewichtReplyToProtokollItem(retVal.GewichtLesenReply);
                protItem2.ReferenceId = protokollId;
                protItem2.DruckEtikett = mitDruck;
                protItem2.Memo = memo;
                protItem2.MachineId = machineId;
                protItem2.MdeBelId = mdeBelId;
                protItem2.MdeBelPosId = mdeBelPosId;
                protItem2.Response = retVal.Reply.ToString();
                _logger.Log(protItem2);
                retVal.GewichtLesenReply.ProtokollId = protItem2.ProtokollId;
                retVal.GewichtLesenReply.WaageId = WaageId;
                return (retVal);
            }
        }


        ProtokollItem protItem = GewichtReplyToProtokollItem(retVal.GewichtLesenReply);
        protItem.ReferenceId = protokollId;
        protItem.DruckEtikett = mitDruck;
        protItem.Memo = memo;
        protItem.MachineId = machineId;
        protItem.MdeBelId = mdeBelId;
        protItem.MdeBelPosId = mdeBelPosId;
        protItem.Response = retVal.Reply.ToString();
        _logger.Log(protItem);
        retVal.GewichtLesenReply.ProtokollId = protItem.ProtokollId;
        retVal.GewichtLesenReply.WaageId = WaageId;
        return retVal;
    }

    public WaageReply WiegenInBewegung()
    {
        return _commProvider.WiegenInBewegung();
    }

    /// <summary>
    /// Weighs and logs like Wiegen, then tares at the measured gross so the next reading shows only
    /// what is added; the tare reply is discarded.
    /// </summary>
    public WaageReply Zuwiegen(bool mitDruck, int protokollId, string memo, string machineId, long mdeBelId, int mdeBelPosId)
    {
        WaageReply? retVal = Wiegen(mitDruck, protokollId, memo, machineId, mdeBelId, mdeBelPosId);
        if (retVal.MessageType == MessageType.Error)
            return retVal;
        Tara(retVal.GewichtLesenReply.Bruttogewicht);
        return retVal;
    }

    /// <summary>
    /// Starts the provider's NotifyStatus on a new foreground thread, then enables forwarding;
    /// StopNotifyStatus only clears the flag, so that thread runs until the provider returns.
    /// </summary>
    public void ShowStatus(int intervall)
    {
        ThreadStart ntStart = delegate { _commProvider.NotifyStatus(intervall); };
        Thread ntThread = new Thread(ntStart);
        ntThread.Start();
        _notifyStatus = true;
    }

    public void StopNotifyStatus()
    {
        _notifyStatus = false;
    }

    /// <summary>
    /// Common part of every log record; Request is always "Wiegen", also for counting and reference
    /// records, and callers set the remaining fields afterwards.
    /// </summary>
    private ProtokollItem GewichtReplyToProtokollItem(GewichtLesenReply reply)
    {
        ProtokollItem itm = new ProtokollItem
        {
            WaageId = WaageId,
            Benutzer = Benutzer,
            GewichtLesenReply = reply,
            Response = reply.Input,
            Request = "Wiegen"
        };
        return itm;
    }

    /// <summary>
    /// These commands pass straight to the provider without logging or reply checks.
    /// </summary>
    public WaageReply StueckgewichtBerechnen(decimal stueck)
    {
        return _commProvider.StueckgewichtBerechnen(stueck);
    }

    public WaageReply StueckgewichtFestliegen(decimal gewicht)
    {
        return _commProvider.StueckgewichtFestliegen(gewicht);
    }

    public WaageReply VerpackVStart(string orderNo)
    {
        return _commProvider.VerpackVStart(orderNo);
    }

    public WaageReply VerpackVPause(string orderNo)
    {
        return _commProvider.VerpackVPause(orderNo);
       
    }

    public WaageReply VerpackVEnd(string orderNo)
    {
        return _commProvider.VerpackVEnd(orderNo);
        
    }


}
