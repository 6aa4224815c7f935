using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;

using Xamarin.Forms;

using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Data;
using belnetor.Extensions;
using belnetor.Extensions.Data;
using belnetor.Mde.Next.Resources;
using belnetor.Mde.Next.Services;
using belnetor.Mde.Next.Views;

namespace belnetor.Mde.Next.ViewModels
{
    public partial class PositionErfassungViewModel : MdeBaseViewModel
    {
        /// <summary>
        /// Returns null when the user cancels or the extra field entry is left, an empty
        /// LagerplaetzeItem when no choice is needed or a pallet ends picking, and the chosen
        /// location otherwise.
        /// </summary>
#if OTHER_VERSION // other version: needs members that exist nowhere; nothing calls EditZiellagerPlatzAsync
        public async Task<LagerplaetzeItem> EditZiellagerPlatzAsync(MdeBelegPosition mdePos = null, bool ignoreKomProcess = false)
        {
            // While picking is running, no location is asked for unless the caller passes
            // ignoreKomProcess.
            if (_inKommProcess && !ignoreKomProcess)
            {
                return new LagerplaetzeItem();
            }

            // A given line means the location is asked for that line; without one it is asked for
            // the whole document.
            var palloc = mdePos != null;

            var titleNoneLoc = "";
            // Mode 1 asks only per line, mode 2 only per document; a request of the other kind
            // returns an empty item at once.
            if (MdeBuilder.MdeBelegart.ZiellagerAbfrageModus.GetValueOrDefault() == 1)
            {
                if (!palloc)
                {
                    return new LagerplaetzeItem();
                }

                titleNoneLoc = string.Join(AppResources.TrennzeichenPunkt, new List<string>
                {
                    mdePos.Artikelnummer,
                    mdePos.Bezeichnung1
                }
                    .Where(a => !string.IsNullOrWhiteSpace(a))
                    .ToArray());
            }
            else if (MdeBuilder.MdeBelegart.ZiellagerAbfrageModus.GetValueOrDefault() == 2)
            {
                if (palloc)
                {
                    return new LagerplaetzeItem();
                }

                titleNoneLoc = string.Join(AppResources.TrennzeichenPunkt, new List<string>
                {
                    MdeBuilder.MdeBeleg.Matchcode,
                    MdeBuilder.MdeBeleg.Empfaenger
                }
                    .Where(a => !string.IsNullOrWhiteSpace(a))
                    .ToArray());

                // When a target document exists, its reference replaces the title built from the
                // current document.
                if (MdeBuilder.SollBeleg != null)
                {
                    titleNoneLoc = string.Join(AppResources.TrennzeichenPunkt, new List<string>
                    {
                        MdeBuilder.SollBeleg.Referenznummer,
                        MdeBuilder.SollBeleg.Matchcode,
                        MdeBuilder.SollBeleg.Empfaenger
                    }
                        .Where(a => !string.IsNullOrWhiteSpace(a))
                        .ToArray());
                }
            }

            PalettenItem palet = null;

            Tuple<LagerplaetzeItem, PalettenItem> result = null;

            if (MdeBuilder.MdeBelegart.ZiellagerAbfrageModus.GetValueOrDefault() != 0)
            {
                var btn1 = AppResources.DestinationLagerplatz;
                var btn2 = AppResources.CaptionLagerplatz;
                // Property 10032 lets a pallet be chosen as well, so both captions mention it.
                if (MdeBuilder.MdeBelegart.GetProperty<bool>(10032))
                {
                    btn1 += " / " + AppResources.CaptionPaletteShort;
                    btn2 += " / " + AppResources.CaptionPaletteShort;
                }

                btn1 += " " + AppResources.CaptionSelect;
                var pmodelKlein = new LpViewModel(
                        Navigation,
                        MdeBuilder,
                        mdePos,
                        MdeBuilder.Validator)
                {
                    TitleCaption1 = btn1,
                    TitleCaption2 = titleNoneLoc,
                    TitleSearchField = btn2
                };

                // Property 10057 switches the suggested locations on; zero keeps the lookups below
                // from running.
                var ziellagerVorschlagAktiv = (short)MdeBuilder.MdeBelegart.GetProperty<short>(10057);

                var vorschlagLp = (int?)null;
                var pickVorschlagLp = (int?)null;
                // die IgnoreKomProcess wird bspw bei der Freigabe von Sperrpaletten angegeben, da gibt es diese "first"
                if (mdePos != null && ignoreKomProcess)
                {
                    var pList1 = new List<ArtikelItem>();
                    // Walks backwards from this line, so the line itself is included; Info lines
                    // act as a boundary and lines without an article are skipped.
                    var lastIndex = MdeBuilder.MdeBeleg.Positionen.IndexOf(mdePos);
                    // Die bisherigen Positionen bis auf den derzeitigen runter, daher der While loop
                    while (lastIndex >= 0)
                    {
                        var lastPos = MdeBuilder.MdeBeleg.Positionen[lastIndex];

                        if (lastPos.PosType == MdePositionsType.Info)
                        {
                            break;
                        }

                        if (lastPos.ArtikelItem == null)
                        {
                            --lastIndex;
                            continue;
                        }

                        pList1.Add(lastPos.ArtikelItem);
                        --lastIndex;
                    }

                    // A location is suggested only when every collected line points to the same
                    // PlatzID; one differing line drops the suggestion.
                    if (pList1.Select(a => a.PlatzID).Distinct().Count() == 1)
                    {
                        vorschlagLp = pList1[0].PlatzID;
                    }

                    // pList1 is only filled from earlier lines back to the last Info line; if none
                    // of them has an ArtikelItem, the list is empty and no pick location is suggested.
                    if (pList1.Count > 0 && pList1[0].UserDefinedFields.Contains("USER_PickPlatzID"))
                    {
                        // The same rule holds for the pick location: all collected lines must
                        // carry one value in USER_PickPlatzID.
                        if (pList1.Select(a => a.UserDefinedFields["USER_PickPlatzID"].GetValue<int>()).Distinct().Count() == 1)
                        {
                            pickVorschlagLp = pList1[0].UserDefinedFields["USER_PickPlatzID"].GetValue<int>();
                        }
                    }
                }

                // The current line's own location is used only when the earlier lines gave no
                // single shared location.
                if (!vorschlagLp.HasValue && !ignoreKomProcess)
                {
                    vorschlagLp = mdePos?.ArtikelItem?.PlatzID;
                    if (mdePos?.ArtikelItem != null && mdePos.ArtikelItem.UserDefinedFields.Contains("USER_PickPlatzID"))
                    {
                        pickVorschlagLp = mdePos.ArtikelItem.UserDefinedFields["USER_PickPlatzID"].GetValue<int>();
                    }
                }

                // The custom event may override both suggestions and add two labels, but not when
                // ignoreKomProcess is set.
                var request = await MdeBuilder.ProcessUserInputEvent(BelegartenUserInputEvents.BeforeOpenLagerplatzSelectForm, "", mdePos);
                if (request != null && !ignoreKomProcess)
                {
                    if (request.Label1Id != null)
                    {
                        vorschlagLp = request.Label1Id;
                    }

                    if (request.Label2Id != null)
                    {
                        pickVorschlagLp = request.Label2Id;
                    }
                }

                // The lifted comparison is false for null, so a missing suggestion does not cause
                // a search.
                if (vorschlagLp > 0 && ziellagerVorschlagAktiv != 0)
                {
                    pmodelKlein.TipLagerplatz = await new LagerplatzDataProvider().SearchAsync(0, 0, vorschlagLp.ToString());
                }

                if (pickVorschlagLp > 0 && ziellagerVorschlagAktiv != 0)
                {
                    pmodelKlein.PickLagerplatz = await new LagerplatzDataProvider().SearchAsync(0, 0, pickVorschlagLp.ToString());
                }

                // A configured default location is preselected in the dialog, independent of the
                // suggestions.
                if (MdeBuilder.MdeBelegart.DefaultZiellagerplatzID > 0)
                {
                    pmodelKlein.LpItem = await new LagerplatzDataProvider().SearchAsync(0, 0, MdeBuilder.MdeBelegart.DefaultZiellagerplatzID.ToString());
                }

                if (request != null && !ignoreKomProcess)
                {
                    if (!string.IsNullOrEmpty(request.LabelCaption1))
                    {
                        pmodelKlein.LabelCaption1 = request.LabelCaption1;
                        pmodelKlein.Label1 = request.Label1;
                    }

                    if (!string.IsNullOrEmpty(request.LabelCaption2))
                    {
                        pmodelKlein.LabelCaption2 = request.LabelCaption2;
                        pmodelKlein.Label2 = request.Label2;
                    }
                }

                await Navigation.PushAsync(new LpSelectPage(pmodelKlein));
                // The dialog reports its choice through ClosedTask; with no location chosen the
                // whole process is cancelled.
                result = (Tuple<LagerplaetzeItem, PalettenItem>)await pmodelKlein.ClosedTask;
                if (result == null || result.Item1 == null)
                {
                    return null;
                }
                palet = result.Item2;
            }
            else if (MdeBuilder.MdeBelegart.DefaultZiellagerplatzID.GetValueOrDefault() == 0 || palloc)
            {
                return new LagerplaetzeItem();
            }
            else
            {
                var clp = await new LagerplatzDataProvider().SearchAsync(0, 0, MdeBuilder.MdeBelegart.DefaultZiellagerplatzID.ToString());

                // An unknown default location yields an empty item rather than a failure.
                if (clp == null)
                {
                    return new LagerplaetzeItem();
                }

                result = Tuple.Create(clp, palet);
            }

            // A chosen pallet takes the other path: the extra fields are asked for, the line is
            // saved, and picking ends.
            if (palet != null)
            {
                var refer = new MdeBelegPositionReferenzPal();
                refer.SetPalette(palet);

                var userService = new UserFieldsService(Navigation);

                var allUserFieldsForType = UserDefinedFieldsProvider.GetUserDefinedFields(SettingsService.LocalConnection, null, new MdeBelegPosition().UserDefinedFieldsClassName);
                var titleLoc = string.Join(AppResources.TrennzeichenPunkt, new[]
                {
                    MdeBelegPosition.Artikelnummer,
                    MdeBelegPosition.Bezeichnung1
                });
                var fieldsResult = await userService.RequestUserFields(
                    UserFieldAnzeigeModus.Erfassung,
                    MdeBuilder,
                    MdeBelegPosition.UserDefinedFieldsClassName,
                    allUserFieldsForType,
                    MdeBelegPosition,
                    AppResources.CaptionUserFields,
                    titleLoc);

                // Leaving the extra field entry cancels everything, before the line is saved or
                // picking ends.
                if (!fieldsResult)
                {
                    return null;
                }

                // The description is refreshed before saving so that lines for the same article on
                // the same pallet or location end up with the same text.
                if (mdePos != null)
                {
                    // Um in der gleichen Palette oder im gleichen LP bei gleichem Artikel Bezeichnung für beide ändern zu können 
                    // kann es notwendig sein, dass die Bezeichnung nachträglich geändert wird (z. B. bei der Freigabe von Sperrpaletten)
                    await new MdeBelegPositionHelper().RefreshBezeichnungByMdeBelegart(MdeBuilder, mdePos);
                    await AddPosition(mdePos, abschliessen: false);
                }

                // Uses the load carrier of type 0; when there is none the quantity passed on is 1.
                var pal = palet.Ladungstraegern.Find(a => a.Typ == 0);

                MdeBuilder.EndKommissionierung(refer, pal?.ToLadungstragerItem(), pal == null ? 1 : pal.Anzahl.GetValueOrDefault(), allUserFieldsForType, null, MdePositionsType.PalletteinlagerungttinAusLp);
                return new LagerplaetzeItem();
            }

            // es wurde ein Lagerplatz ausgewählt
            if (!ignoreKomProcess)
            {
                if (palloc)
                {
                    // Which lines follow the given line depends on the pallet-in-pallet mode of
                    // the document type.
                    var positionen = MdeBuilder.MdeBeleg.GetProcessPositions(mdePos, (PalInPalMode)MdeBuilder.MdeBelegart.PalInPalWirkung.GetValueOrDefault());
                    foreach (var pos in positionen)
                    {
                        // For a stock transfer the choice is the target location; otherwise it
                        // replaces the line's location.
                        if (MdeBuilder.MdeBelegart.IstLagerumbuchungBool)
                        {
                            pos.SetZielLagerplatz(result.Item1);
                        }
                        else
                        {
                            pos.SetLagerplatz(result.Item1);
                        }
                    }
                }
                else
                {
                    var collection = MdeBuilder.MdeBeleg.PositionenFlattern();
                    var bewegte = collection
                        .Any(a => Constants.PosTypesSetZiellagerplatz.Contains(a.PosType));

                    IEnumerable<MdeBelegPosition> positionen;

                    // If any moved line exists, only moved lines and lines without online picking
                    // are affected; otherwise every line is.
                    if (bewegte)
                    {
                        positionen = collection
                            .Where(a => Constants.PosTypesSetZiellagerplatz.Contains(a.PosType))
                            .ToList();

                        ((List<MdeBelegPosition>)positionen).AddRange(MdeBuilder.MdeBeleg.GetPositionsWithoutOnlineKomm());
                    }
                    else
                    {
                        positionen = collection.ToList();
                    }

                    // palloc is always false in this branch, so only the line types decide which
                    // loop runs.
                    if (!palloc && positionen.Any(a => Constants.PosTypesSetZiellagerplatz.Contains(a.PosType)))
                    {
                        foreach (var pos in positionen.Where(a => Constants.PosTypesSetZiellagerplatz.Contains(a.PosType)))
                        {
                            if (MdeBuilder.MdeBelegart.IstLagerumbuchungBool)
                            {
                                pos.SetZielLagerplatz(result.Item1);
                            }
                            else
                            {
                                pos.SetLagerplatz(result.Item1);
                            }
                        }
                    }
                    else
                    {
                        foreach (var pos in positionen)
                        {
                            if (MdeBuilder.MdeBelegart.IstLagerumbuchungBool)
                            {
                                pos.SetZielLagerplatz(result.Item1);
                            }
                            else
                            {
                                pos.SetLagerplatz(result.Item1);
                            }
                        }
                    }
                }
            }

            return result.Item1;
        }
#endif
    }
}
