/*
 * Each constant is one Unicode Private Use Area character, which displays as intended only in a
 * font that defines that code point.
 */
namespace belnetor.Mde.Next.Resources;

public static class Icons
{
	public const string Einkauf = "\ue854";
	public const string Verkauf = "\uea12";
	public const string Lager = "\ue558";
	public const string Produktion = "\uebbc";
	public const string Sonder = "\ue873";
	public const string Etikettierung = "\ue54e";
	public const string QS = "\uea3a";
	public const string BDE = "\ue425";
}
