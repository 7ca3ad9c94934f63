// Stand-in for the iRacing SDK wrapper (iRacingSdkWrapper.dll), which no package registry serves.
namespace iRacingSdkWrapper
{
    public class TelemetryValue<T>
    {
        public TelemetryValue(string name, T value)
        {
            Name = name;
            Value = value;
        }

        public string Name { get; }
        public T Value { get; }
    }
}
