// Stand-in for the iRacing SDK wrapper (iRacingSdkWrapper.dll), which no package registry serves.
// SessionInfo: the simulator's session text (YAML); queries start here.
namespace iRacingSdkWrapper
{
    public class SessionInfo
    {
        public SessionInfo(string yaml, double updateTime)
        {
            RawYaml = yaml ?? "";
            UpdateTime = updateTime;
        }

        public string RawYaml { get; }
        public double UpdateTime { get; }

        public YamlQuery this[string key] => new YamlQuery(RawYaml, new List<KeyValuePair<string, string>>())[key];
    }
}
