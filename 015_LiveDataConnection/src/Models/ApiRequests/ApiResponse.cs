/*
 * Reply envelope holding a status code, a message, an optional version and a typed Result; the
 * non-generic subclass fixes Result to object and normalises Version.
 */
using System;
using System.Text.Json.Serialization;

namespace LiveDataConnection.Models.ApiRequests
{
    [Serializable]
    public class ApiResponse<T>
    {
        public string? Version { get; set; }
        public int StatusCode { get; set; }
        /// <summary>
        /// Computed from StatusCode on each read: 200 and 299 give true, 199 and 300 give false.
        /// </summary>
        public bool IsSuccessStatusCode => (StatusCode >= 200 && StatusCode < 300);
        public string Message { get; set; }
        [JsonConstructor]
        public ApiResponse(int statusCode, string message = "")
        {
            StatusCode = statusCode;
            Message = message;
        }

        public T Result { get; set; } = default;
    }

    [Serializable]
    public class ApiResponse : ApiResponse<object>
    {
        [JsonConstructor]
        public ApiResponse(int statusCode, string message = "", object? result= null, string? version = "") :
            base(statusCode, message)
        {
            StatusCode = statusCode;
            Message = message;
            Result = result;
            // Null, empty or whitespace-only versions become an empty string, so Version is never
            // null after this constructor.
            Version = string.IsNullOrWhiteSpace(version) ? "" : version;
        }
    }
}
