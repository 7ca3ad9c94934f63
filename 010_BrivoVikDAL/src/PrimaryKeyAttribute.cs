// Stands in for Microsoft.EntityFrameworkCore.PrimaryKeyAttribute of EF Core 7+ (which needs .NET 6);
// EF Core 3.1 on net48 does not read it, so ModelBuilderPrimaryKeyExtensions.ApplyPrimaryKeyAttributes
// sets the keys it names.
using System;

namespace Microsoft.EntityFrameworkCore
{
    /// <summary>
    /// Names the properties that make up an entity's (composite) primary key, in key order.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = true)]
    public sealed class PrimaryKeyAttribute : Attribute
    {
        public PrimaryKeyAttribute(string propertyName, params string[] additionalPropertyNames)
        {
            PropertyNames = new[] { propertyName }.Concat(additionalPropertyNames ?? Array.Empty<string>()).ToList();
        }

        public IReadOnlyList<string> PropertyNames { get; }
    }
}
