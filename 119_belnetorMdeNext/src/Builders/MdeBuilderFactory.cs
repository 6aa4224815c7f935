/*
 * Chooses the builder for a document type by testing its flags in a fixed order, where the first
 * match wins. Time-capture values come before the PPS flag, and inventory is tested before special
 * documents. Types matching no rule raise NotImplementedException with their Bezeichnung.
 */
using System;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Resources;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Builders
{
    static class MdeBuilderFactory
    {
        public static MdeBelegBuilderBase GetMdeBuilder(INavigation navigation, MdeBelegartenItem belegart)
        {
            // Values 1 and 2 give the time builder, and 3 and 4 give the batch time builder; any
            // other value falls through to the flags.
            if (belegart.ZeiterfassungModusCheckValue > 0 && belegart.ZeiterfassungModusCheckValue < 3) { return new MdeBuilderPpsZeit(navigation, belegart); }
            if (belegart.ZeiterfassungModusCheckValue == 3 || belegart.ZeiterfassungModusCheckValue == 4) { return new MdeBuilderPpsZeitBatch(navigation, belegart); }
            if (belegart.IstPPSBool) { return new MdeBelegBuilderPps(navigation, belegart); }
            // Stock movements that are also inventories skip this and reach the inventory builder.
            if (belegart.IstLagerbewegungBool && !belegart.IstInventurBool) { return new MdeBelegBuilderLager(navigation, belegart); }
            if (belegart.IstInventurBool) { return new MdeBelegBuilderInventur(navigation, belegart); }
            if (belegart.IstVKBelegBool || belegart.IstEKBelegBool) { return new MdeBelegBuilderAbf(navigation, belegart); }
            if (belegart.IstSonderBelegBool) { return new MdeBelegBuilderSonder(navigation, belegart); }
            throw new NotImplementedException(string.Format(AppResources.ErrorMdeBelegartNotSupported, belegart.Bezeichnung));
        }
    }
}
