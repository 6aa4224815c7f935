using System;
using System.Reflection;

namespace belnetor.RENROZO.ChargenAnalysen.Helper
{
    public static class FactoryHelper
    {
        /// <summary>
        /// Erzeugt aus einer Base-Klasse eine von ihr abgeleitete Klasse und kopiert alle Properties
        /// vom Typ der Base-Klasse in die neue Klasse
        /// </summary>
        /// <typeparam name="TF">Base-Type</typeparam>
        /// <typeparam name="T">Abgeleiteter Type</typeparam>
        /// <param name="Base">Basis-Type</param>
        /// <returns>Abgeleiteten Type</returns>
        public static T Construct0<TF, T>(TF Base) where T : TF, new()
        {
            // Creates T through its parameterless constructor, then copies into it the public
            // properties declared on TF. Reference-type values are shared with Base, not cloned.
            T derived = new T();
            CopyProperties0<TF, T>(Base, derived);
            return derived;
        }

        /// <summary>
        /// Kopiert sämtliche Property-Eigenschaften von einem Basis-Type TF auf einen
        /// davon abgeleiteten Type T
        /// </summary>
        /// <typeparam name="TF">Base-Type</typeparam>
        /// <typeparam name="T">Abgeleiteter Type</typeparam>
        /// <param name="Base">Basis-Type</param>
        /// <param name="derived">Abgeleiteten Type</param>
        public static void CopyProperties0<TF, T>(TF Base, T derived) where T : TF, new()
        {
            PropertyInfo[] pisBase = typeof(TF).GetProperties();
            foreach (PropertyInfo piBase in pisBase)
            {
                // A property is copied only if T has one with the same name and type, a public
                // setter and no index parameters. Any other property keeps the value the
                // constructor gave it.
                PropertyInfo piBaseToCheck = typeof(T).GetProperty(piBase.Name, piBase.PropertyType);
                if (piBaseToCheck != null && piBaseToCheck.GetSetMethod() != null && piBase.GetIndexParameters().Length == 0 && piBaseToCheck.GetIndexParameters().Length == 0)
                    piBaseToCheck.SetValue(derived, piBase.GetValue(Base, null), null);
            }
        }
        
        /// <summary>
        /// Erzeugt ein neues Objekt 'T', und kopiert alle Eigenschaften vom Typ 'TF' vom Quell-Objekt in das neue Objekt.
        /// </summary>
        /// <typeparam name="TF">Quell-Type</typeparam>
        /// <typeparam name="T">Ziel-Type (Destination)</typeparam>
        /// <param name="source">Quell-Type</param>
        /// <returns>Ziel-Type (Destination)</returns>
        public static T CreateAndCopy<TF, T>(TF source) where T : new()
        {
            // Unlike Construct0, T need not derive from TF. The properties are matched by the
            // runtime types of both objects, so a subclass instance passed as source also gives up
            // its own properties.
            T dest = new T();
            CopyProperties1(source, dest);
            return dest;
        }

        /// <summary>
        /// Kopiert sämtliche Property-Eigenschaften von einem Quell-Type TF auf einen
        /// Ziel-Type T.
        /// </summary>
        /// <param name="source">Quell-Type TF</param>
        /// <param name="dest">Ziel-Type T</param>
        public static void CopyProperties1(object source, object dest)
        {
            // source and dest must not be null, because GetType is called on both.
            PropertyInfo[] pisSources = source.GetType().GetProperties();
            foreach (PropertyInfo piSource in pisSources)
            {
                PropertyInfo piDestinationToCheck = dest.GetType().GetProperty(piSource.Name, piSource.PropertyType);
                // Same matching rules as in CopyProperties0. Indexers are skipped because they
                // cannot be read without index arguments.
                if (piDestinationToCheck != null && piDestinationToCheck.GetSetMethod() != null && piSource.GetIndexParameters().Length == 0 && piDestinationToCheck.GetIndexParameters().Length == 0)
                    piDestinationToCheck.SetValue(dest, piSource.GetValue(source, null), null);
            }
        }
    }
}
