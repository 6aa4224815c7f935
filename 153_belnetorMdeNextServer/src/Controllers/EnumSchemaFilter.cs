/*
 * Swagger schema filter that lists enum values as the strings clients use: each member's
 * EnumMemberAttribute value when set, otherwise its name.
 */
using System;
using System.Linq;
using Microsoft.AspNetCore.Mvc;
using Swashbuckle.AspNetCore.SwaggerGen;
using Microsoft.OpenApi.Models;
using Microsoft.OpenApi.Any;
using System.Runtime.Serialization;

namespace belnetor.MdeNext.Server.Controllers;

public class EnumSchemaFilter : ISchemaFilter
{

    public void Apply(OpenApiSchema model, SchemaFilterContext context)
    {
        if (context.Type.IsEnum)
        {
            model.Enum.Clear();
            foreach (var name in Enum.GetNames(context.Type))
            {
                // Only members declared on the enum type itself are searched. A member marked
                // [EnumMember(Value = "open")] is listed as open, while a missing or blank Value
                // falls back to the member name.
                var enumMemberAttribute = context.Type.GetMember(name)
                    .FirstOrDefault(m => m.DeclaringType == context.Type)
                    ?.GetCustomAttributes(typeof(EnumMemberAttribute), false)
                    .OfType<EnumMemberAttribute>()
                    .FirstOrDefault();

                var value = enumMemberAttribute == null || string.IsNullOrWhiteSpace(enumMemberAttribute.Value)
                    ? name
                    : enumMemberAttribute.Value;

                model.Enum.Add(new OpenApiString(value));
            }
        }
    }
}
