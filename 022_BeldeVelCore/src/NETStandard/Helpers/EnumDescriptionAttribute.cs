namespace BeldeVel.Core.NETStandard.Helpers
{
    /// <summary>
    /// The text shown for an enum member (e.g. "Lap Number" for LapNumber) in the program's lists.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class EnumDescriptionAttribute : Attribute
    {
        public EnumDescriptionAttribute(string description)
        {
            Description = description;
        }

        public string Description { get; }
    }
}
