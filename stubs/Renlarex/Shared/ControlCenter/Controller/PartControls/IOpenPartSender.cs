// Stand-in for the Renlarex host: the sender of an "open part/report" command of the client, told when the command
// finished or failed (Renlarex.Shared.ControlCenter.Controller.PartControls.IOpenPartSender).
namespace Renlarex.Shared.ControlCenter.Controller.PartControls
{
    public interface IOpenPartSender
    {
        void MacroCommandFinished();
        void RunMacroCommandFailed(RunCommandFailedEventArgs e);
    }
}
