/*
 * Holds a keyed, captioned collection of item view models whose caption is shown only when it
 * carries distinct text.
 */
using System;
using belnetor.Mde.Next.Resources;
using MvvmHelpers;

namespace belnetor.Mde.Next.ViewModels;

public class ChargeBestandGroup : ObservableRangeCollection<ChargeBestandItemViewModel>
{
    public string Key { get; }
    public string Caption { get; }
    
    /// <summary>
    /// False for a null, empty or whitespace caption, or one equal to the shared resource caption.
    /// </summary>
    public bool CaptionVisible => !String.IsNullOrWhiteSpace(Caption)
                                  && Caption != AppResources.CaptionChargen;

    public ChargeBestandGroup(string key, string caption)
    {
        Key = key;
        Caption = caption;
    }
}
