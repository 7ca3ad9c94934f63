/*
 * Stateless helpers for the live connection. They check a token's expiry, match service addresses
 * against a fixed allow-list, and convert between UTC and a named system time zone. Two mappings
 * turn timing, track or note states into a single live session state. The class has no fields, so
 * its methods can be called in any order.
 */
using System;
using System.IdentityModel.Tokens.Jwt;
using LiveDataConnection.Interfaces;
using LiveDataConnection.Model.Enumerations;
using LiveDataConnection.Models.Enumerations;

namespace LiveDataConnection
{
    internal class UtilityClass : IUtilityClass
    {
        #region Public Methods

        /// <summary>
        /// Decodes the token with ReadJwtToken and only compares its expiry; any error while
        /// parsing is caught and reported as false.
        /// </summary>
        public bool IsTokenValid(string token)
        {
            try
            {
                if (string.IsNullOrEmpty(token)) return false;

                var handler = new JwtSecurityTokenHandler();
                var jsonToken = handler.ReadJwtToken(token);
                // The comparison is strict, so a token that expires at exactly the current UTC
                // instant already counts as invalid.
                return jsonToken.ValidTo > DateTime.UtcNow;
            }
            catch
            {
                return false;
            }
        }

        public bool IsUriValid(string httpUri)
        {
            if (string.IsNullOrWhiteSpace(httpUri) || string.IsNullOrEmpty(httpUri)) return false;
            // Trimming lets surrounding whitespace through, but the match is otherwise exact and
            // case-sensitive. For example, the first address with a trailing slash or in upper
            // case returns false.
            if (httpUri.Trim() == "https://live1.timingservice.example"
                || httpUri.Trim() == "https://live2.timingservice.example"
                || httpUri.Trim() == "https://live3.timingservice.example"
                || httpUri.Trim() == "https://live4.timingservice.example"
                || httpUri.Trim() == "https://live5.timingservice.example"
                || httpUri.Trim() == "https://live6.timingservice.example") return true;
            return false;
        }

        public DateTime CustomToUniversalTime(DateTime dateTime, string fusoOrarioId)
        {
            // dateTime is read as wall-clock time in the named zone. An unknown id makes
            // FindSystemTimeZoneById throw, and a local time skipped by a daylight-saving change
            // makes the conversion throw.
            return TimeZoneInfo.ConvertTimeToUtc(dateTime, TimeZoneInfo.FindSystemTimeZoneById(fusoOrarioId));
        }

        public DateTime CustomToLocalTime(DateTime dateTime, string fusoOrarioId)
        {
            var localTime = TimeZoneInfo.FindSystemTimeZoneById(fusoOrarioId);
            // dateTime is treated as UTC; ConvertTimeFromUtc throws when its Kind is Local.
            return TimeZoneInfo.ConvertTimeFromUtc(dateTime, localTime);
        }

        public TipoStatoSessioneLiveEnum? TipoStatoSessioneLiveDaClassifica(TipoStatoCronometraggioEnum tipoStatoCronometraggio, TipoStatoPistaEnum tipoStatoPista)
        {
            // A chequered flag from timing overrides the track state. For example, chequered
            // timing with a green track gives BandieraScacchi.
            if(tipoStatoCronometraggio == TipoStatoCronometraggioEnum.BandieraScacchi)
                return TipoStatoSessioneLiveEnum.BandieraScacchi;
            switch (tipoStatoPista)
            {
                case TipoStatoPistaEnum.BandieraVerde:
                    return TipoStatoSessioneLiveEnum.BandieraVerde;
                case TipoStatoPistaEnum.BandieraGialla_FullCourseYellow:
                    return TipoStatoSessioneLiveEnum.BandieraGialla_FullCourseYellow;
                case TipoStatoPistaEnum.BandieraGialla_SafetyCar:
                    return TipoStatoSessioneLiveEnum.BandieraGialla_SafetyCar;
                case TipoStatoPistaEnum.BandieraGialla_VirtualSafetyCar:
                    return TipoStatoSessioneLiveEnum.BandieraGialla_VirtualSafetyCar;
                // Both red-flag variants collapse into one session state, so whether acquisition
                // is open or closed is lost here.
                case TipoStatoPistaEnum.BandieraRossa_AcquisizioneChiusa:
                    return TipoStatoSessioneLiveEnum.BandieraRossa;
                case TipoStatoPistaEnum.BandieraRossa_AcquisizioneAperta:
                    return TipoStatoSessioneLiveEnum.BandieraRossa;
                // Any other track state yields null, meaning no live session state can be derived
                // from it.
                default:
                    return null;
            }
        }

        /// <summary>
        /// Applies the same mapping to a note state, without the chequered-flag override used for
        /// timing.
        /// </summary>
        public TipoStatoSessioneLiveEnum? TipoStatoSessioneLiveDaNote(TipoStatoNotaEnum tipoStatoNota)
        {
            switch (tipoStatoNota)
            {
                case TipoStatoNotaEnum.BandieraVerde:
                    return TipoStatoSessioneLiveEnum.BandieraVerde;
                case TipoStatoNotaEnum.BandieraGialla_FullCourseYellow:
                    return TipoStatoSessioneLiveEnum.BandieraGialla_FullCourseYellow;
                case TipoStatoNotaEnum.BandieraGialla_SafetyCar:
                    return TipoStatoSessioneLiveEnum.BandieraGialla_SafetyCar;
                case TipoStatoNotaEnum.BandieraGialla_VirtualSafetyCar:
                    return TipoStatoSessioneLiveEnum.BandieraGialla_VirtualSafetyCar;
                case TipoStatoNotaEnum.BandieraRossa_AcquisizioneChiusa:
                    return TipoStatoSessioneLiveEnum.BandieraRossa;
                case TipoStatoNotaEnum.BandieraRossa_AcquisizioneAperta:
                    return TipoStatoSessioneLiveEnum.BandieraRossa;
                default:
                    return null;
            }
        }

        #endregion Public Methods
    }
}
