/*
 * Names a message parser type and the factory that builds it from communication interface options,
 * plus optional default option strings, which are null unless given.
 */
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Communication;
using System;
using System.Collections.Generic;

namespace BrivoVik.Desktop.Definitions.PlugInFramework
{
    public class MessageParserDefinition
    {
        public MessageParserDefinition(Type type)
        {
            Type = type;
            // Ignores the options argument and reads Type each time it runs, so reassigning Type
            // later changes what gets built. Activator.CreateInstance needs a public parameterless
            // constructor, and the cast throws if the instance isn't an IMessageParser.
            MessageParserCreator = (x) => (IMessageParser)Activator.CreateInstance(Type);
            DefaultOptions = null;
        }

        public MessageParserDefinition(Type type, Func<CommunicationInterfaceOptions, IMessageParser> messageParserCreator)
        {
            Type = type;
            MessageParserCreator = messageParserCreator;
            DefaultOptions = null;
        }

        public MessageParserDefinition(Type type, Func<CommunicationInterfaceOptions, IMessageParser> messageParserCreator, Dictionary<string, string> defaultOptions)
        {
            Type = type;
            MessageParserCreator = messageParserCreator;
            DefaultOptions = defaultOptions;
        }

        public Type Type { get; set; }

        public Func<CommunicationInterfaceOptions, IMessageParser> MessageParserCreator { get; set; }

        public Dictionary<string, string> DefaultOptions { get; set; }
    }
}
