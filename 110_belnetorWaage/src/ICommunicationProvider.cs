/*
 * Contract every scale driver fulfils: Create receives the stored connection string before any
 * command, each command answers with a WaageReply, and status pushes arrive through
 * OnNotificationRecieved.
 */
namespace belnetor.Waage.Core;

public interface ICommunicationProvider
{
    event NotificationRecievedDelegate OnNotificationRecieved;


    /// <summary>
    /// Read once by the Waage constructor to fix its number.
    /// </summary>
    int WaageNummer { get; }

    void Create(string connectionString);

    WaageReply Tara(decimal taraGewicht);
    WaageReply TaraAusgleich();
    WaageReply TaraLoeschen();

    WaageReply Wiegen();
    WaageReply WiegenInBewegung();

    WaageReply StueckgewichtBerechnen(decimal stck);

    void NotifyStatus(int intervall);

    WaageReply StueckgewichtFestliegen(decimal gewicht);


    WaageReply VerpackVStart(string orderNo);

    WaageReply VerpackVPause(string orderNo);

    WaageReply VerpackVEnd(string orderNo);
}
