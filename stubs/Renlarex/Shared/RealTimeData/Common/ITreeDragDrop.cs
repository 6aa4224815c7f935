// Stand-in for the Renlarex host: the contract of a tree's drag and drop service (Renlarex.Shared.RealTimeData.Common),
// which the host calls while rows of a tree part are dragged.
namespace Renlarex.Shared.RealTimeData.Common
{
    public interface ITreeDragDrop
    {
        IRealTimeDataCore RealTimeDataCore { get; set; }
        ApplicationContext Context { get; set; }
        TreeDragDropResponse StartDrag(TreeDragDropRequest request);
        TreeDragDropResponse DragOver(TreeDragDropRequest request);
        TreeDragDropResponse DragLeave(TreeDragDropRequest request);
        TreeDragDropResponse Drop(TreeDragDropRequest request);
        TreeDragDropResponse Dropped(TreeDragDropRequest request);
    }
}
