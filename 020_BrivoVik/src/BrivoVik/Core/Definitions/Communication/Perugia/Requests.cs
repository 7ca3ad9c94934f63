/*
 * Models for the Perugia timing API: a login exchange, plus the envelope types Root and
 * RootSession that wrap Manifestazione, Gara, Sessione and passing data. Root carries one session
 * with its list of Transiti. RootSession lists Gara and Sessione pairs through SessioniGara.
 * Iscritto is the only class with behaviour: it redefines equality on numero and classe, so
 * instances with the same two values count as one in hash-based collections. Every other type is a
 * property bag filled by a deserializer.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace BrivoVik.Core.Definitions.Communication.Perugia
{
    public class DatiMeteo
    {
        public int tipo { get; set; }
        public string condizioni { get; set; }
        public int temperaturaAria { get; set; }
        public int temperaturaPista { get; set; }
        public int umidit { get; set; }
    }

    public class Gara
    {
        public string manifestazioneId { get; set; }
        public int garaId { get; set; }
        public string descrizione { get; set; }
        public string descrizioneBreve { get; set; }
        public bool conGuide { get; set; }
        public int tipoMezzo { get; set; }
        public bool grigliaPoleDestra { get; set; }
        public int grigliaPosizioniPerFila { get; set; }
        /// <summary>
        /// This is the only nullable number in Gara, so it stays null when the payload gives none.
        /// The other ints become 0 when missing.
        /// </summary>
        public int? massimoNumeroGuide { get; set; }
        public bool libereConDettaglioGuide { get; set; }
    }

    public class Iscritto
    {
        public string manifestazioneId { get; set; }
        public int garaId { get; set; }
        public int iscrittoId { get; set; }
        public string numero { get; set; }
        public string concorrente { get; set; }
        public string team { get; set; }
        public string mezzo { get; set; }
        public string mezzoCorto { get; set; }
        /// <summary>
        /// Typed as object, so in Equals below, whether two classe values match depends on the
        /// Equals method of whatever runtime type the deserializer stored here.
        /// </summary>
        public object classe { get; set; }
        public List<Piloti> piloti { get; set; }

        /// <summary>
        /// Two entries are equal when numero matches by ordinal string comparison and classe
        /// matches by object.Equals, which treats two nulls as equal. All other fields, including
        /// garaId, iscrittoId and piloti, are ignored. For example, numero "7" with classe null on
        /// both sides gives true even if garaId differs. A null argument, or one that is not an
        /// Iscritto, gives false.
        /// </summary>
        public override bool Equals(object? obj)
        {
            var item = obj as Iscritto;
            if (item == null)
                return false;

            if ((numero == item.numero) && object.Equals(classe, item.classe))
                return true;
            else
                return false;
        }

        public override int GetHashCode()
        {
            // Hashes the same two fields that Equals compares, so equal entries always produce the
            // same hash. If either field changes after the object is added to a HashSet or used as
            // a Dictionary key, the entry can no longer be found.
            return HashCode.Combine(numero, classe);
        }

    }

    public class Manifestazione
    {
        public string manifestazioneId { get; set; }
        public string descrizione { get; set; }
        /// <summary>
        /// Because this DateTime is not nullable, a missing value becomes DateTime.MinValue rather
        /// than null.
        /// </summary>
        public System.DateTime data { get; set; }
        public int numeroIntermedi { get; set; }
        public int contenitoreId { get; set; }
        public List<PuntiManifestazione> puntiManifestazione { get; set; }
        public int numeroIntermediPrincipali { get; set; }
    }

    public class Piloti
    {
        public string manifestazioneId { get; set; }
        public int garaId { get; set; }
        public int iscrittoId { get; set; }
        public int pilotaId { get; set; }
        public string nome { get; set; }
        public string cognome { get; set; }
        public string sigla { get; set; }
        public string nazionalit { get; set; }
        public string nominativo { get; set; }
        public string nominativoBreve { get; set; }
    }

    public class PuntiManifestazione
    {
        public string manifestazioneId { get; set; }
        public int puntoId { get; set; }
        public string descrizione { get; set; }
        public int tipo { get; set; }
        public bool puntoPrincipale { get; set; }
        public bool puntoVelocit { get; set; }
    }

    public class Result
    {
        public Manifestazione manifestazione { get; set; }
        public Gara gara { get; set; }
        public Sessione sessione { get; set; }
        public List<Transiti> transiti { get; set; }
    }

    public class ResultSession
    {
        public Manifestazione manifestazione { get; set; }
        public List<SessioniGara> sessioniGara { get; set; }
    }
    /// <summary>
    /// Root and RootSession share the same envelope fields and differ only in the type of result,
    /// which stays null when the payload has none.
    /// </summary>
    public class Root
    {
        public string version { get; set; }
        public int statusCode { get; set; }
        public bool isSuccessStatusCode { get; set; }
        public string message { get; set; }
        public Result result { get; set; }
    }
    public class RootSession
    {
        public string version { get; set; }
        public int statusCode { get; set; }
        public bool isSuccessStatusCode { get; set; }
        public string message { get; set; }
        public ResultSession result { get; set; }
    }

    public class Sessione
    {
        public string manifestazioneId { get; set; }
        public int garaId { get; set; }
        public string sessioneId { get; set; }
        public string descrizione { get; set; }
        public string descrizioneBreve { get; set; }
        public int stato { get; set; }
        public int durataTempo { get; set; }
        /// <summary>
        /// durataGiri is untyped while durataTempo is an int, so a null or non-numeric lap count
        /// still deserializes.
        /// </summary>
        public object durataGiri { get; set; }
        public DatiMeteo datiMeteo { get; set; }
        /// <summary>
        /// These four schedule times are nullable, unlike Transiti.orario, so missing values stay
        /// null instead of becoming DateTime.MinValue.
        /// </summary>
        public DateTime? orario { get; set; }
        public DateTime? orarioInizio { get; set; }
        public DateTime? orarioFine { get; set; }
        public DateTime? orarioStart { get; set; }
        public bool nonAggregata { get; set; }
        public bool liveSingoloTurno { get; set; }
        public int tipo { get; set; }
        public bool sessioneDiProve { get; set; }
    }

    public class Transiti
    {
        public Iscritto iscritto { get; set; }
        /// <summary>
        /// The list is self-referencing: a Transiti can hold child Transiti to any depth, so code
        /// walking it must recurse. Any level's list is null when the payload leaves it out.
        /// </summary>
        public List<Transiti> transiti { get; set; }
        public string manifestazioneId { get; set; }
        public int garaId { get; set; }
        public string sessioneId { get; set; }
        public DateTime orario { get; set; }
        public int discriminante { get; set; }
        public int iscrittoId { get; set; }
        public int pilotaId { get; set; }
        public int puntoId { get; set; }
        public double velocit { get; set; }
        public bool nonValido { get; set; }
        public bool box { get; set; }
        /// <summary>
        /// Nullable, so a passing with no finish position stays null rather than reading as
        /// position 0.
        /// </summary>
        public int? posizioneTraguardo { get; set; }
    }

    public class SessioniGara
    {
        public Gara gara { get; set; }
        public Sessione sessione { get; set; }
    }

    #region Login Objects

    /// <summary>
    /// Credentials body, grouped in the Login Objects region with LoginResponse. That reply's
    /// nested ResultMessage carries IsSuccess and Token.
    /// </summary>
    public class PerugiaRequestObject
    {
        public string username { get; set; }
        public string password { get; set; }
    }

    public class LoginResponse
    {
        /// <summary>
        /// Same envelope fields as Root but in PascalCase. Whether they bind to lowercase JSON keys
        /// depends on the serializer's case-sensitivity settings.
        /// </summary>
        public string Version { get; set; }
        public int StatusCode { get; set; }
        public bool IsSuccessStatusCode { get; set; }
        public string Message { get; set; }
        public ResultMessage Result { get; set; }
    }

    public class ResultMessage
    {
        public bool IsSuccess { get; set; }
        public string Token { get; set; }
    }

    #endregion Login Objects

}
