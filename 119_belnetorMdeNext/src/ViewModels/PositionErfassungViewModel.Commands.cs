using System.Threading.Tasks;
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.ViewModels
{
    public enum PositionSelectionModus { ShowExisting }

    /// <summary>Removes a captured position through the builder (the view model has a property of this name).</summary>
    public sealed class DeletePositionCommand
    {
        readonly PositionErfassungViewModel _vm;
        public DeletePositionCommand(PositionErfassungViewModel vm) { _vm = vm; }
        public Task Execute(MdeBelegPosition position) => _vm.MdeBuilder.DeletePosition(position);
    }

    /// <summary>
    /// The command objects the constructor (.Constructor.cs) builds, joined to the capture view model's
    /// own steps that do the work under other names (ShowMdeBelegKopfInfo, ShowPositions,
    /// ShowPositionInfo, HandleImages, the builder's DeletePosition).
    /// </summary>
    public partial class PositionErfassungViewModel
    {
        private sealed class MdeBelegKopfInfoCommand
        {
            readonly PositionErfassungViewModel _vm;
            public MdeBelegKopfInfoCommand(PositionErfassungViewModel vm) { _vm = vm; }
            public async void Execute(object parameter) => await _vm.ShowMdeBelegKopfInfo();
        }

        private sealed class GoToPositionCommand
        {
            readonly PositionErfassungViewModel _vm;
            public GoToPositionCommand(PositionErfassungViewModel vm) { _vm = vm; }
            public Task Execute(PositionSelectionModus modus) => _vm.ShowPositions();
        }

        private sealed class ShowPositionPhotoCommand
        {
            readonly PositionErfassungViewModel _vm;
            public ShowPositionPhotoCommand(PositionErfassungViewModel vm, Builders.MdeBelegBuilderBase builder) { _vm = vm; }
            public Task Execute(MdeBelegPosition position) => _vm.HandleImages();
        }

        private sealed class PositionInfoCommand
        {
            readonly PositionErfassungViewModel _vm;
            public PositionInfoCommand(PositionErfassungViewModel vm) { _vm = vm; }
            public Task Execute(object parameter) => _vm.ShowPositionInfo(false);
        }
    }
}
