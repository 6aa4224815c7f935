/*
 * Shows picture bytes supplied by the caller in a modal window, either as a one-column image grid
 * or as one picture box sized to the first picture. Callers first fill BilderCollection through
 * AddPictureToCollection and then call one of the two ShowDialog methods. Those methods decode the
 * bytes into Image objects, build the controls and open the form modally. Every decoded image is
 * also recorded in gridImages so that Dispose can release it.
 */
using belnetor.Sage100.Integration.Picture.Entities;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace belnetor.Sage100.Integration.Picture.Forms
{
    internal class BilderForm : Form
    {
        private readonly DataGridView BilderGrid = new DataGridView();

        internal List<BilderItem> BilderCollection = new List<BilderItem>();

        private IContainer components = null;

        /// <summary>
        /// Holds each Image this form decodes, so that Dispose can free them after the controls
        /// that display them are gone.
        /// </summary>
        private readonly List<Image> gridImages = new List<Image>();

        public BilderForm()
        {
            InitializeComponent();
        }

        public void AddPictureToCollection(int id, string information, byte[] picture)
        {
            BilderCollection.Add(new BilderItem
            {
                ID = id,
                Information = information,
                Picture = picture
            });
        }

        public void ClearPictureCollection()
        {
            BilderCollection.Clear();
        }

        public void ShowDialogPictureGrid()
        {
            // With an empty collection no grid is built, and the dialog still opens, showing only
            // the empty form.
            if (BilderCollection.Count > 0)
            {
                SetupDataGridView();
                PopulateDataGridView();
                // Clears the selection so that no cell starts highlighted when the dialog opens.
                this.BilderGrid.ClearSelection();
            }

            ShowDialog();
        }

        public void ShowDialogPictureSingle()
        {
            if (BilderCollection.Count > 0)
            {
                // Only the first item is displayed; any other items in the collection are ignored
                // here.
                PopulatePictureBox();
            }

            ShowDialog();
        }

        private void PopulatePictureBox()
        {
            // The stream is left open because Image.FromStream needs its source stream for as long
            // as the image is used.
            MemoryStream ms = new MemoryStream(BilderCollection.FirstOrDefault().Picture);
            Image img = Image.FromStream(ms);
            gridImages.Add(img);

            PictureBox pictureBox = new PictureBox
            {
                Location = new Point(5, 5),
                Name = "picBild",
                Size = new Size(img.Width, img.Height),
                TabIndex = 0,
                TabStop = false,
                Image = img
            };

            Controls.Add(pictureBox);
            // Adds a margin to the image size for the window frame. For example, a 400x300 image
            // gives a 425x350 form.
            Size = new Size(img.Width + 25, img.Height + 50);
        }

        private void PopulateDataGridView()
        {
            foreach (BilderItem item in BilderCollection)
            {
                MemoryStream ms = new MemoryStream(item.Picture);
                Image img = Image.FromStream(ms);
                gridImages.Add(img);
                // Each picture becomes one row whose single cell is the image column added in
                // SetupDataGridView, so that setup must run first.
                BilderGrid.Rows.Add(img);
            }
        }

        private void SetupDataGridView()
        {
            Controls.Add(BilderGrid);
            BilderGrid.ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.Gray;
            BilderGrid.ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.White;
            BilderGrid.ColumnHeadersDefaultCellStyle.Font = new Font(BilderGrid.Font, FontStyle.Regular);

            // Set properties of the DataGridView control.
            BilderGrid.Name = "grdBilder";
            BilderGrid.Location = new Point(5, 5);
            BilderGrid.Size = new Size(850, 500);
            BilderGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells;
            BilderGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            // Change the styles of the DataGridView.
            BilderGrid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
            BilderGrid.CellBorderStyle = DataGridViewCellBorderStyle.Single;
            BilderGrid.GridColor = System.Drawing.Color.Black;
            BilderGrid.RowHeadersVisible = false;

            DataGridViewImageColumn imgCol = new DataGridViewImageColumn
            {
                Name = "Bild",
                HeaderText = "Bild",
                SortMode = DataGridViewColumnSortMode.NotSortable,
                Width = 100,
                ImageLayout = DataGridViewImageCellLayout.Zoom,
                Resizable = DataGridViewTriState.True
            };
            // A null NullValue makes empty cells draw nothing instead of the default missing-image
            // placeholder.
            imgCol.DefaultCellStyle.NullValue = null;
            BilderGrid.Columns.Add(imgCol);

            BilderGrid.SelectionMode = DataGridViewSelectionMode.CellSelect;
            BilderGrid.MultiSelect = false;

            // Docking fills the form, so it takes over from the Location and Size set above.
            BilderGrid.Dock = DockStyle.Fill;
            BilderGrid.AllowUserToAddRows = false;

            // This fixed size is the initial window size; the docked grid follows it on resize.
            Size = new Size(636, 600);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
            // The images are freed after base.Dispose has disposed the child controls, so no grid
            // or picture box is still showing them.
            if (disposing)
            {
                foreach (Image image in gridImages)
                {
                    image.Dispose();
                }
                gridImages.Clear();
            }
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(BilderForm));
            SuspendLayout();
            // 
            // BilderForm
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(800, 450);
            Icon = (Icon)resources.GetObject("$this.Icon");
            Name = "BilderForm";
            Text = "belnetor Bilder";
            ResumeLayout(false);
        }
    }
}
