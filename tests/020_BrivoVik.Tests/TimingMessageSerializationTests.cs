/*
 * Round-trips timing messages through a SystemTextJsonMessageSerializer set up like the program's
 * own, both as plain JSON and through the compressed path. Each message kind must be registered
 * under its key for the discriminator to bring back the right type.
 */
using System;
using System.Collections.Generic;
using System.Text.Json;
using System.Text.Json.Serialization;
using BeldeVel.Core.NETStandard.Serialization;
using GalveZa.Core.Definitions.Communication.Messages;
using Xunit;

namespace BrivoVik.Tests
{
    public class TimingMessageSerializationTests
    {
        // Wired as the program's MessageSerialization.Initialize wires it: discriminator "t",
        // empty collections and nulls left out, each message kind registered under its key.
        private static IMessageSerializer<BaseTimingMessage> MakeSerializer()
        {
            // The derived-type list for BaseTimingMessage stays empty; the two message kinds are
            // registered by key on the serializer options below instead.
            var derivedTypes = new Dictionary<Type, List<DerivedTypeInfo>> { { typeof(BaseTimingMessage), new List<DerivedTypeInfo>() } };
            var resolver = new HHJsonTypeInfoResolver("t", derivedTypes);
            resolver.Modifiers.Add(JsonTypeInfoResolverModifiers.IgnoreEmptyCollections);
            var options = new JsonSerializerOptions { DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull, TypeInfoResolver = resolver };
            var serializerOptions = new MessageSerializerOptions<BaseTimingMessage>(options);
            serializerOptions.RegisterTypeForAutoSerialization("AttackModeMessage", typeof(AttackModeMessage));
            serializerOptions.RegisterTypeForAutoSerialization("ClearPitStopFlagMessage", typeof(ClearPitStopFlagMessage));
            return new SystemTextJsonMessageSerializer<BaseTimingMessage>(serializerOptions);
        }

        [Fact]
        public void MessageSurvivesTheRelayRoundTrip()
        {
            var serializer = MakeSerializer();
            var sent = new AttackModeMessage("7", true) { MessageTime = new DateTime(2024, 5, 1, 12, 0, 0) };

            string json = serializer.SerializeMessage(sent);
            var received = Assert.IsType<AttackModeMessage>(serializer.DeserializeMessage(json));
            // The compressed path runs separately from the plain JSON one, and only its car ID is
            // compared.
            var unpacked = Assert.IsType<AttackModeMessage>(serializer.DeserializeCompressedMessage(serializer.SerializeAndCompressMessage(sent)));

            // The JSON carries the registered key under "t" and the car ID under the short name
            // "cid".
            Assert.Contains("\"t\":\"AttackModeMessage\"", json);
            Assert.Contains("\"cid\":\"7\"", json);
            Assert.Equal("7", received.CarID);
            Assert.True(received.IsActive);
            // The message time has to come back equal, not just the payload fields.
            Assert.Equal(sent.MessageTime, received.MessageTime);
            Assert.Equal("7", unpacked.CarID);
        }

        [Fact]
        public void ClearPitStopFlagKeepsItsCarThroughTheRelay()
        {
            var serializer = MakeSerializer();

            var received = serializer.DeserializeMessage(serializer.SerializeMessage(new ClearPitStopFlagMessage("7")));

            // ClearPitStopFlagMessage must come back as its own type, still holding its car ID.
            Assert.Equal("7", Assert.IsType<ClearPitStopFlagMessage>(received).CarID);
        }
    }
}
