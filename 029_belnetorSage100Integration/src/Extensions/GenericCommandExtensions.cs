/*
 * Adds a nullable DateTime to an IGenericCommand as a double OLE Automation date parameter, and
 * passes null through unchanged.
 */
using Renlarex.OfficeLine.Data;
using System;

namespace belnetor.Sage100.Integration.Extensions
{
    public static class GenericCommandExtensions
    {


        public static void AppendOaDateTimeInParameter<T>(this T aCommand, string parameterName, DateTime? value)
            where T : IGenericCommand
        {

            double? val = null;
            if (value != null)
                val = value.GetValueOrDefault().AddDays(-2).ToOADate();

            aCommand.AppendInParameter(parameterName, typeof(double), val);
        }
    }
}
