/*
 * Checks and carries out move-only drag-and-drop in a customer hierarchy tree whose rows are
 * wrapped as KundenhierarchieItem objects and compared by their Ebene string. DragOver and Drop
 * apply the same chain of checks in the same order: a Move operation, a target row, at least one
 * source row, one shared Ebene across all sources, and then a rule per target Ebene that limits
 * which source Ebene may be placed under it. Only Drop acts on a passing request: it calls
 * KundenhierarchieItem.MoveSelfAndDecendants and returns the rows of the items that call returns,
 * plus the target row. StartDrag, DragLeave and Dropped run no checks and hand the request's rows
 * back with Success set.
 */
using System;
using System.Collections.Generic;

using Renlarex.Shared.RealTimeData.Core;
using Renlarex.Shared.RealTimeData.Common;
using System.Linq;


namespace belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.KundenhierarchieGrundlagen
{
    public class KundenhierarchieDragDropService : ITreeDragDrop
    {
        public Renlarex.Shared.RealTimeData.Common.IRealTimeDataCore RealTimeDataCore { get; set; }

        public ApplicationContext Context { get; set; }

        /// <summary>
        /// Accepts every request and echoes its source and target rows back unchanged.
        /// </summary>
        public TreeDragDropResponse DragLeave(TreeDragDropRequest request)
        {
            var response = new TreeDragDropResponse();
            response.Success = true;
            response.SourceRows = request.SourceRows;
            response.TargetRow = request.TargetRow;
            return response;
        }

        /// <summary>
        /// Only answers whether the move would be allowed; nothing is moved here. The first failing
        /// check sets Success false and Error, and every later check is skipped.
        /// </summary>
        public TreeDragDropResponse DragOver(TreeDragDropRequest request)
        {
            var response = new TreeDragDropResponse();

            // Copy and link operations are refused with the generic NotSupportedException message
            // rather than a hierarchy-specific text.
            if (request.DragDropType != DragDropType.Move)
            {
                response.Success = false;
                response.Error = new NotSupportedException().Message;
            }
            else if (request.TargetRow == null)
            {
                response.Success = false;
                response.Error = "Ziel-Ebene wurde nicht angegeben";
            }
            else if (request.SourceRows == null)
            {
                response.Success = false;
                response.Error = "Quell-Ebene wurde nicht angegeben";
            }
            else if (request.SourceRows.Count < 1)
            {
                // An empty but non-null source list gets the same message as a null list.
                response.Success = false;
                response.Error = "Quell-Ebene wurde nicht angegeben";
            }
            else
            {
                // The target row and each source row are wrapped so the rules below can read their
                // Ebene.
                var targetLevel = new KundenhierarchieItem(request.TargetRow);
                var sourceLevels = new List<KundenhierarchieItem>();
                foreach (var sourceRow in request.SourceRows)
                {
                    var sourceLevel = new KundenhierarchieItem(sourceRow);
                    sourceLevels.Add(sourceLevel);
                }
                //condition 1: sourcelevels must all be of same Typ
                if (sourceLevels.Select(i => i.Ebene).Distinct().Count() > 1)
                {
                    // Distinct counts the different Ebene values in the selection, so a Kunde and
                    // a Kontor selected together give 2 and are rejected. Because the selection
                    // shares one Ebene once this check passes, the rules below test only the first
                    // source item.
                    response.Success = false;
                    response.Error = "Auswahl muss vom gleichen Ebenen Typ sein";
                }
                //condition 2: Kunde cannot contain sublevels
                else if (targetLevel.Ebene == "Kunde")
                {
                    // A Kunde target rejects every source Ebene, including [nicht zugeordnet].
                    response.Success = false;
                    response.Error = "in Kunde keine weitere Unterebenen";
                }
                //condition 3: Kundenbereich can only contain Kunden
                else if (targetLevel.Ebene == "Kundenbereich" &&
                    (sourceLevels.First().Ebene == "Kundenbereich" ||
                    sourceLevels.First().Ebene == "Kontor" ||
                    sourceLevels.First().Ebene == "Zentrale" ||
                    sourceLevels.First().Ebene == "Int. Zentrale"))
                {
                    // Only the four listed source Ebene values are refused here, so a Kunde,
                    // [nicht zugeordnet] or any other Ebene string passes this rule.
                    response.Success = false;
                    response.Error = "im Kundenbereich nur Kunde oder [nicht zugeordnet]";
                }
                //condition 4: Kontor can only contain Kundenbereiche
                else if (targetLevel.Ebene == "Kontor" &&
                    (sourceLevels.First().Ebene == "Kunde" ||
                    sourceLevels.First().Ebene == "Kontor" ||
                    sourceLevels.First().Ebene == "Zentrale" ||
                    sourceLevels.First().Ebene == "Int. Zentrale"))
                {
                    // For example, a Kontor target with two Kundenbereich sources passes: Distinct
                    // gives 1, the target is neither Kunde nor Kundenbereich, and Kundenbereich is
                    // not in this list. The Zentrale and Int. Zentrale rules do not match the
                    // Kontor target, so the chain reaches Success true.
                    response.Success = false;
                    response.Error = "im Kontor nur Kundenbereich oder [nicht zugeordnet]";
                }
                //condition 5: Zentrale can only contain Kontore
                else if (targetLevel.Ebene == "Zentrale" &&
                    (sourceLevels.First().Ebene == "Kundenbereich" ||
                    sourceLevels.First().Ebene == "Kunde" ||
                    sourceLevels.First().Ebene == "Zentrale" ||
                    sourceLevels.First().Ebene == "Int. Zentrale"))
                {
                    response.Success = false;
                    response.Error = "in Zentrale nur Kontor oder [nicht zugeordnet]";
                }
                //condition 6: Int. Zentrale can only contain Zentralen
                else if (targetLevel.Ebene == "Int. Zentrale" &&
                    (sourceLevels.First().Ebene == "Kundenbereich" ||
                    sourceLevels.First().Ebene == "Kunde" ||
                    sourceLevels.First().Ebene == "Kontor" ||
                    sourceLevels.First().Ebene == "Int. Zentrale"))
                {
                    response.Success = false;
                    response.Error = "in Int. Zentrale nur Zentrale oder [nicht zugeordnet]";
                }
                else if (targetLevel.Ebene == "[nicht zugeordnet]" &&
                    sourceLevels.First().Ebene == "Int. Zentrale")
                {
                    // A [nicht zugeordnet] target refuses only Int. Zentrale sources, so any other
                    // Ebene may be placed there.
                    response.Success = false;
                    response.Error = "in [nicht zugeordnet] nur Zentrale, Kontor, Kundenbereich, Kunde oder [nicht zugeordnet]";
                }
                else
                {
                    // This is also reached for any target Ebene string that none of the rules
                    // above names, so such a target accepts every source.
                    response.Success = true;
                }
            }
            return response;
        }

        /// <summary>
        /// Runs the same checks as DragOver on its own, so a drop is refused even if DragOver was
        /// never called for it. The error texts differ from DragOver's only by the trailing
        /// "erlaubt".
        /// </summary>
        public TreeDragDropResponse Drop(TreeDragDropRequest request)
        {
            var response = new TreeDragDropResponse();

            if (request.DragDropType != DragDropType.Move)
            {
                response.Success = false;
                response.Error = new NotSupportedException().Message;
            }
            else if (request.TargetRow == null)
            {
                response.Success = false;
                response.Error = "Ziel-Ebene wurde nicht angegeben";
            }
            else if (request.SourceRows == null || request.SourceRows.Count < 1)
            {
                // Unlike DragOver, null and empty source lists are tested in one condition, with
                // the same message for both.
                response.Success = false;
                response.Error = "Quell-Ebene wurde nicht angegeben";
            }
            else
            {
                var targetLevel = new KundenhierarchieItem(request.TargetRow);
                var sourceLevels = new List<KundenhierarchieItem>();
                foreach (var sourceRow in request.SourceRows)
                {
                    var sourceLevel = new KundenhierarchieItem(sourceRow);
                    sourceLevels.Add(sourceLevel);
                }
                //condition 1: sourcelevels must all be of same Typ
                if (sourceLevels.Select(i => i.Ebene).Distinct().Count() > 1)
                {
                    response.Success = false;
                    response.Error = "Auswahl muss vom gleichen Ebenen Typ sein";
                }
                //condition 2: Kunde cannot contain sublevels
                else if (targetLevel.Ebene == "Kunde")
                {
                    response.Success = false;
                    response.Error = "in Kunde keine weitere Unterebenen erlaubt";
                }
                //condition 3: Kundenbereich can only contain Kunden
                else if (targetLevel.Ebene == "Kundenbereich" &&
                    (sourceLevels.First().Ebene == "Kundenbereich" ||
                    sourceLevels.First().Ebene == "Kontor" ||
                    sourceLevels.First().Ebene == "Zentrale" ||
                    sourceLevels.First().Ebene == "Int. Zentrale"))
                {
                    response.Success = false;
                    response.Error = "im Kundenbereich nur Kunde oder [nicht zugeordnet] erlaubt";
                }
                //condition 4: Kontor can only contain Kundenbereiche
                else if (targetLevel.Ebene == "Kontor" &&
                    (sourceLevels.First().Ebene == "Kunde" ||
                    sourceLevels.First().Ebene == "Kontor" ||
                    sourceLevels.First().Ebene == "Zentrale" ||
                    sourceLevels.First().Ebene == "Int. Zentrale"))
                {
                    response.Success = false;
                    response.Error = "im Kontor nur Kundenbereich oder [nicht zugeordnet] erlaubt";
                }
                //condition 5: Zentrale can only contain Kontore
                else if (targetLevel.Ebene == "Zentrale" &&
                    (sourceLevels.First().Ebene == "Kundenbereich" ||
                    sourceLevels.First().Ebene == "Kunde" ||
                    sourceLevels.First().Ebene == "Zentrale" ||
                    sourceLevels.First().Ebene == "Int. Zentrale"))
                {
                    response.Success = false;
                    response.Error = "in Zentrale nur Kontor oder [nicht zugeordnet] erlaubt";
                }
                //condition 6: Int. Zentrale can only contain Zentralen
                else if (targetLevel.Ebene == "Int. Zentrale" &&
                    (sourceLevels.First().Ebene == "Kundenbereich" ||
                    sourceLevels.First().Ebene == "Kunde" ||
                    sourceLevels.First().Ebene == "Kontor" ||
                    sourceLevels.First().Ebene == "Int. Zentrale"))
                {
                    response.Success = false;
                    response.Error = "in Int. Zentrale nur Zentrale oder [nicht zugeordnet] erlaubt";
                }
                else if (targetLevel.Ebene == "[nicht zugeordnet]" &&
                    sourceLevels.First().Ebene == "Int. Zentrale")
                {
                    response.Success = false;
                    response.Error = "in [nicht zugeordnet] nur Zentrale, Kontor, Kundenbereich, Kunde oder [nicht zugeordnet] erlaubt";
                }
                else
                {
                    // The move is done here, and only after every rule has passed.
                    var sourcedescendants = KundenhierarchieItem.MoveSelfAndDecendants(targetLevel, sourceLevels);

                    response.Success = true;
                    // The response does not echo the request's source rows. It carries one row per
                    // item returned by the move, in the order they are returned.
                    response.SourceRows = new RowSet();
                    foreach (var i in sourcedescendants)
                    {
                        response.SourceRows.Add(i.GetRow());
                    }
                    // The target row is rebuilt from the wrapped target item after the move rather
                    // than copied from the request.
                    response.TargetRow = targetLevel.GetRow();
                }
            }
            return response;
        }

        /// <summary>
        /// Runs no checks and reports success, handing the request's rows back as given.
        /// </summary>
        public TreeDragDropResponse Dropped(TreeDragDropRequest request)
        {
            var response = new TreeDragDropResponse();
            response.Success = true;
            response.SourceRows = request.SourceRows;
            response.TargetRow = request.TargetRow;
            return response;
        }

        /// <summary>
        /// Any drag may start, because the hierarchy rules are checked only in DragOver and Drop.
        /// </summary>
        public TreeDragDropResponse StartDrag(TreeDragDropRequest request)
        {
            var response = new TreeDragDropResponse();
            response.Success = true;
            response.SourceRows = request.SourceRows;
            response.TargetRow = request.TargetRow;
            return response;
        }
    }
}
