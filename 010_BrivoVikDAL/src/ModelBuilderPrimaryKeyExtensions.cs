using System.Reflection;
using Microsoft.EntityFrameworkCore;

namespace BrivoVik.DAL
{
    /// <summary>
    /// Sets up the keys that the entities name with [PrimaryKey]: EF Core 3.1 has no convention for that
    /// attribute, so a context calls this from OnModelCreating.
    /// </summary>
    public static class ModelBuilderPrimaryKeyExtensions
    {
        public static ModelBuilder ApplyPrimaryKeyAttributes(this ModelBuilder modelBuilder)
        {
            foreach (var entityType in modelBuilder.Model.GetEntityTypes().ToList())
            {
                var primaryKey = entityType.ClrType?.GetCustomAttribute<PrimaryKeyAttribute>();
                if (primaryKey != null)
                    modelBuilder.Entity(entityType.ClrType).HasKey(primaryKey.PropertyNames.ToArray());
            }
            return modelBuilder;
        }
    }
}
