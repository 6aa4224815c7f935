/*
 * Tests the macro that decides whether the rental capture opens for a document type and article,
 * and the two rental licence calls. Validate builds the macro's named parameters from alternating
 * name and value strings and runs it in process. Open reads the _ValidateOpen flag back from the
 * returned parameters. The cancel flag and message come out separately, so rule tests can check
 * both opening and cancelling. Each test starts from a fresh database file built from
 * verleihung.sql, so updates made in one test never reach another.
 */
using belnetor.Sage100.Wawi.Verleihung.RealTimeData;
using belnetor.Sage100.Wawi.Verleihung.RealTimeData.Macros;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;
using Xunit;

namespace WawiBelege.Tests
{
    public class VerleihungJobTests
    {
        /// <summary>
        /// pairs must hold an even count; with an odd count the last name has no value and pairs[i
        /// + 1] throws.
        /// </summary>
        private static NamedParameters Validate(Mandant man, out bool cancel, out string message, params string[] pairs)
        {
            var prms = new NamedParameters();
            for (int i = 0; i < pairs.Length; i += 2) prms.Add(new NamedParameter(pairs[i], pairs[i + 1]));
            return new ValidateBelegartVerleihung().Run(man, prms, out cancel, out message);
        }

        /// <summary>
        /// The flag comes back in the same parameter collection that was passed in; true means the
        /// rental capture opens.
        /// </summary>
        private static bool Open(NamedParameters result) => System.Convert.ToBoolean(result.TryGetItem("_ValidateOpen").Value);

        // VLH-01: the rental slip VVM (rental effect) with the batch-bound rental article PAL-1 opens the rental capture.
        [Fact]
        public void ValidateBelegart_RentalTypeAndArticleOpen()
        {
            var file = WawiBelegeDatabase.NewFile("verleihung.sql");
            // The runner takes the parameters as name=value strings and must finish with exit code
            // 0 before the same case is checked in process.
            Assert.Equal(0, WawiBelegeDatabase.Run(file, new[] { "belnetor.Sage100.Wawi.Verleihung.RealTimeData.dll" }, "macro", "ValidateBelegartVerleihung",
                "_Kennzeichen=VVM", "_Erfassungsart=4000", "_IstManuell=0", "_ValidateOpen=0", "_Artikelnummer=PAL-1"));
            using (var man = WawiBelegeDatabase.Open(file))
            {
                // Same parameters as the runner call, so the in-process result must agree with it.
                Assert.True(Open(Validate(man, out var cancel, out _, "_Kennzeichen", "VVM", "_Erfassungsart", "4000", "_IstManuell", "0", "_ValidateOpen", "0", "_Artikelnummer", "PAL-1")));
                Assert.False(cancel);
            }
        }

        // VLH-01 rules: a type without rental effect or an article that is no rental article does not open; a manual
        // entry always opens; an unknown article and a missing parameter cancel the macro.
        [Fact]
        public void ValidateBelegart_Rules()
        {
            using (var man = WawiBelegeDatabase.Open(WawiBelegeDatabase.NewFile("verleihung.sql")))
            {
                Assert.False(Open(Validate(man, out _, out _, "_Kennzeichen", "VVL", "_Erfassungsart", "4000", "_IstManuell", "0", "_ValidateOpen", "0", "_Artikelnummer", "PAL-1")));
                Assert.False(Open(Validate(man, out _, out _, "_Kennzeichen", "VVM", "_Erfassungsart", "4000", "_IstManuell", "0", "_ValidateOpen", "0", "_Artikelnummer", "A-100")));
                // _IstManuell -1 opens even with VVL and A-100, each of which alone keeps the
                // capture closed in the two lines above.
                Assert.True(Open(Validate(man, out _, out _, "_Kennzeichen", "VVL", "_Erfassungsart", "4000", "_IstManuell", "-1", "_ValidateOpen", "0", "_Artikelnummer", "A-100")));

                // NIX is not in the article data, so the macro cancels and names the article in
                // its message.
                Validate(man, out var cancel, out var message, "_Kennzeichen", "VVM", "_Erfassungsart", "4000", "_IstManuell", "0", "_ValidateOpen", "0", "_Artikelnummer", "NIX");
                Assert.True(cancel);
                Assert.Contains("NIX", message);
                // _IstManuell and _Artikelnummer are left out; the cancel message names the
                // missing IstManuell.
                Validate(man, out cancel, out message, "_Kennzeichen", "VVM", "_Erfassungsart", "4000", "_ValidateOpen", "0");
                Assert.True(cancel);
                Assert.Contains("IstManuell", message);
            }
        }

        // VLH-02: the rental licence: the check answers (029's LicValid as written); the licence read behind the edit is
        // refused by the licence library.
        [Fact]
        public void Licence_CheckAnswersEditRefused()
        {
            using (var man = WawiBelegeDatabase.Open(WawiBelegeDatabase.NewFile("verleihung.sql")))
            {
                // Both security calls answer with an empty string.
                Assert.Equal(string.Empty, new AppLibraryCallSecurity().Run(man, "SecurityLicenseIsValid"));
                Assert.Equal(string.Empty, new AppLibraryCallSecurity().Run(man, "SecurityLicenseEdit"));
                var errors = new ApplicationStateInfo();
                // The module ids are passed as short values cast from the enums; any refusal shows
                // up as a non-zero error count.
                belnetor.Sage100.Integration.Security.GetLicense(man, (short)SecurityModul.belnetor_Verleihung, "Verleihung", (short)LicModul.stanzen, false, true, true, errors);
                Assert.NotEqual(0, errors.Count);
            }
        }
    }
}
