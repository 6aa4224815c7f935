/*
 * Holds the pictures of a position's article and maps a running picture index to a cell of a grid
 * with three columns. The picture list starts empty and is filled after construction, and NoData
 * reports whether it is still empty.
 */
using belnetor.Mde.Next.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using Xamarin.Forms;

namespace belnetor.Mde.Next.ViewModels
{
    class PositionInfoPictureViewModel : MdeBaseViewModel
    {
        public MdeBelegPosition MdeBelegPosition { get; }

        public bool NoData => !PosInfoPictures.Any();
        
        public List<ArtikelPicturetem> PosInfoPictures { get; } = new List<ArtikelPicturetem>();

        public PositionInfoPictureViewModel()
        {
        }

        public PositionInfoPictureViewModel(Xamarin.Forms.INavigation navigation, MdeBelegPosition mdeBelegPosition)
        {
            Navigation = navigation;
            MdeBelegPosition = mdeBelegPosition;
        }

        public Tuple<int, int> GetPictureGridIndexes(int count)
        {
            // Item1 is the column and Item2 is the row, filled row by row. For example, index 7
            // gives column 1, row 2, and index 3 gives column 0, row 1.
            var posX = count % 3;
            var posY = count / 3;
            return new Tuple<int, int>(posX, posY);
        }
    }
}
