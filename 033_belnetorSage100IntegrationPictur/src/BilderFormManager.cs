using belnetor.Sage100.Integration.Picture.Forms;

namespace belnetor.Sage100.Integration.Picture
{
    /// <summary>
    /// Public entry to the picture viewer: collects the pictures and opens the form, a single
    /// picture on its own, several in the grid.
    /// </summary>
    public class BilderFormManager
    {
        private readonly BilderForm _form = new BilderForm();

        public void AddPictureToCollection(int id, string information, byte[] picture)
        {
            _form.AddPictureToCollection(id, information, picture);
        }

        public void ShowDialogPicture()
        {
            if (_form.BilderCollection.Count == 1)
                _form.ShowDialogPictureSingle();
            else
                _form.ShowDialogPictureGrid();
        }
    }
}
