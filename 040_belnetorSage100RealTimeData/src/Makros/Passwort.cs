/*
 * Encrypts or decrypts the text in "_PasswordInput" and stores the result in "_PasswordOutput".
 * The "_Method" value picks the direction. All three parameters must be present, otherwise an
 * exception is thrown and turned into a cancel carrying its message.
 */
using System;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Shared.Encryption;

namespace belnetor.Sage100.RealTimeData.Makros
{
    public class Passwort : Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess.MacroProcessBase
    {
        protected override string Name
        {
            get
            {
                return "Passwort";
            }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                // The three presence checks run before any conversion, so a missing key gives a
                // specific message instead of a null reference error at the final assignment.
                if (!parameters.Any(p => p.Name == "_Method"))
                    throw new ArgumentNullException("Paramenter '_Method' nicht initialisiert.");

                if (!parameters.Any(p => p.Name == "_PasswordInput"))
                    throw new ArgumentNullException("Paramenter '_PasswordInput' nicht initialisiert.");

                if (!parameters.Any(p => p.Name == "_PasswordOutput"))
                    throw new ArgumentNullException("Paramenter '_PasswordOutput' nicht initialisiert.");

                string method = ConversionHelper.ToString(parameters.TryGetItem("_Method")?.Value);

                string passwordInput = ConversionHelper.ToString(parameters.TryGetItem("_PasswordInput")?.Value);
                string passwordOutput = string.Empty;

                // A method other than "DecryptPasswort" or "EncryptPasswort" leaves the output as
                // an empty string. That string is still written back, replacing any earlier
                // "_PasswordOutput" value.
                switch (method)
                {
                    case "DecryptPasswort":
                        // Calls TrippleDESCSP.DecryptText and TrippleDESCSP.EncryptText. An
                        // exception from either call skips the write to "_PasswordOutput" and
                        // becomes a cancel in the catch.
                        passwordOutput = TrippleDESCSP.DecryptText(passwordInput);
                        break;
                    case "EncryptPasswort":
                        passwordOutput = TrippleDESCSP.EncryptText(passwordInput);
                        break;
                }

                parameters.TryGetItem("_PasswordOutput").Value = passwordOutput;

                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;

                return parameters;
            }
        }

        protected override void Prepare()
        {
            return;
        }
    }
}
