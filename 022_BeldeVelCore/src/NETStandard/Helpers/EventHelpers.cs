using System.Reflection;

namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Detaches handlers from objects that are being dropped, so that they let go of their listeners.
/// </summary>
public static class EventHelpers
{
    /// <summary>
    /// Clears every field-like event of anObject (and of its base classes): the delegate field behind
    /// each event is set to null.
    /// </summary>
    public static void RemoveAllEventHandlers(object anObject)
    {
        if (anObject == null) return;
        for (var type = anObject.GetType(); type != null; type = type.BaseType)
        {
            foreach (var anEvent in type.GetEvents(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
            {
                var field = type.GetField(anEvent.Name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.DeclaredOnly);
                if (field != null && typeof(Delegate).IsAssignableFrom(field.FieldType))
                {
                    field.SetValue(anObject, null);
                }
            }
        }
    }
}
