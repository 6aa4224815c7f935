/*
 * Declares an empty abstract base that derives from DataReferenceProcessBase and adds no members.
 */
namespace SampleDatareferenceProcessBase
{
  public abstract class SampleDataReferenceBase: Renlarex.OfficeLine.Shared.RealTimeData.DataReferenceProcess.DataReferenceProcessBase
  {
  }
}
