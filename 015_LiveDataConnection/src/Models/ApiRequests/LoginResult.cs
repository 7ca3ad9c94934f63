/*
 * Login outcome with a success flag and an optional token, both set through the constructor
 * System.Text.Json uses when deserialising.
 */
using System;
using System.Text.Json.Serialization;

namespace LiveDataConnection.Models.ApiRequests
{
    [Serializable]
    public class LoginResult
    {
        public bool IsSuccess { get; set; }
        public string? Token { get; set; }

        [JsonConstructor]
        public LoginResult(bool isSuccess, string? token)
        {
            IsSuccess = isSuccess;
            Token =  token;
        }
    }
}
