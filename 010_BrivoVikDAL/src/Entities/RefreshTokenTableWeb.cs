/*
 * Stores an issued refresh token with its subject, client, origin, issue and expiry times and
 * protected ticket text, keyed by the string Id.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace BrivoVik.DAL.Entities
{
    public class RefreshTokenTableWeb
    {
        [Key]
        public string Id { get; set; }

        [Required]
        [MaxLength(50)]
        public string Subject { get; set; }

        [Required]
        [MaxLength(50)]
        public string ClientId { get; set; }

        [Required]
        [MaxLength(50)]
        public string Origin { get; set; }

        public DateTime IssuedUtc { get; set; }

        public DateTime ExpiresUtc { get; set; }

        [Required]
        public string ProtectedTicket { get; set; }
    }
}
