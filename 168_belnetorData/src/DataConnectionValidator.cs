/*
 * Defines the validation rules for DataConnection: name, server, database and user must be
 * present, an OL user is required once an OL database is given, and the tenant must be positive.
 */
using belnetor.Validation;
using belnetor.Validation.Validators;

namespace belnetor.Data
{
    public class DataConnectionValidator : Validator<DataConnection>
    {
        public DataConnectionValidator()
        {
            RuleFor(x => x.Name, new NotNull<DataConnection>(x => x.Name), "Should not be empty");
            RuleFor(x => x.Server, new NotNull<DataConnection>(x => x.Server), "Should not be empty");
            RuleFor(x => x.Database, new NotNull<DataConnection>(x => x.Database), "Should not be empty");
            RuleFor(x => x.User, new NotNull<DataConnection>(x => x.User), "Should not be empty");

            // Fails only when OLDatabase is set and OLUser is blank; a connection without
            // OLDatabase passes this rule.
            RuleFor(x => x.OLUser, new IsExpressionValid<DataConnection>(x => string.IsNullOrWhiteSpace(x.OLDatabase) || !string.IsNullOrEmpty(x.OLUser)), "OLUser should not be empty if OLDatabase defined");

            // An unset ManId reads as 0 and fails this rule; the rule is registered under the
            // OLUser property.
            RuleFor(x => x.OLUser, new IsExpressionValid<DataConnection>(x => x.ManId > 0), "Mandant should be positive short");
        }
    }
}
