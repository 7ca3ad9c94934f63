/*
 * Marks a message parser class with an ID, name and version, plus behaviour flags that other code
 * reads. MessageParserExtensions.GetProtocolId takes the ID from this attribute.
 */
using System;

namespace BrivoVik.Core.Definitions.Communication
{
    public class TSMessageParserAttribute : Attribute
    {
        public Guid ID { get; set; }
        public string Name { get; set; }
        public string Version { get; set; }
        /// <summary>
        /// Defaults to one endpoint when the attribute usage does not set it.
        /// </summary>
        public int NumberOfEndPoints { get; set; } = 1;
        public bool HTMLRequiresRefresh { get; set; }
        
        public bool HTMLRequiresIFrameRead { get; set; }
        public bool IsResetScoreboardRequiredWhenReadHistory { get; set; }
        [Obsolete("Please implement the IConfigurableSSLMessageParser interface on the message processor instead of using this attribute property.")]
        public bool IsSocketSslRequired { get; set; }
        public int ErrorRetryAttempts { get; set; }
        public bool CustomExternalReplayLogic { get; set; }
        
        public TSMessageParserAttribute(string sId, string sTypeName, string sMessageVersion)
        {
            // Guid.Parse throws FormatException when the text is not a GUID, so a malformed ID
            // fails when the attribute is instantiated through reflection.
            this.ID = Guid.Parse(sId);
            this.Name = sTypeName;
            this.Version = sMessageVersion;
        }

        public TSMessageParserAttribute(string anID, string aName, string aVersion, bool anHTMLRequiresRefresh)
        {
            this.ID = Guid.Parse(anID);
            this.Name = aName;
            this.Version = aVersion;
            this.HTMLRequiresRefresh = anHTMLRequiresRefresh;
        }
    }
}
