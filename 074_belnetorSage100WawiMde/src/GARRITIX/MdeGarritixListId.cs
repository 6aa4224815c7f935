/*
 * Numeric identifiers of GARRITIX hook points. The code turns them into definition names with
 * DefinitionList.GetDefinitionName before running the hook. The values are set explicitly and are
 * not in declaration order.
 */
namespace belnetor.Sage100.Wawi.Mde.GARRITIX
{
    public enum MdeGarritixListId
    {
        belnetorMdeBuildKomSave = 1,
        belnetorMdeBuildAbfAfterInitBeleg = 2,
        belnetorMdeBuildAbfAfterAddPosition = 3,
        belnetorMdeBelegFreigabeAbfBeforeSave = 10,
        belnetorMdeBelegFreigabeAbfAfterSave = 11,
        belnetorMdeBelegFreigabePpsBeforeSave = 12,
        belnetorMdeBelegFreigabePpsAfterSave = 13,
        belnetorMdeBelegFreigabeAbfBeforeKreditlimit = 14,
        belnetorMdeBelegFreigabeAbfBeforeLiefersperre = 15,
        belnetorMdeBelegFreigabeAbfCheckBelegFreigabe = 18,

        /// <summary>
        /// The values 16 and 17 come after 18 in the source, and 19 is not used. A new member
        /// therefore needs a number that no other member has.
        /// </summary>
        belnetorMdeBelegBeforeSave = 16,
        belnetorMdeBelegAfterSave = 17,

        belnetorMdeBuildEngineBeforeExecute = 20,
        belnetorMdeBuildEngineExecuting = 21,
        belnetorMdeBuildEngineAfterExecute = 22,

        belnetorMdeRueckmeldungBeforeSavePpsRueckmeldung = 23,
        belnetorMdeRueckmeldungAfterSavePpsRueckmeldung = 24,

        belnetorMdeBelegFreigabePpsAfterAddPosition = 25,

        belnetorMdeBelegfreigabeAfterCreateBehaviourConfiguration = 26,
    }
}
