/*
 * Describes an HTTP call and its outcome. A request names the API path and the types that its
 * success and failure bodies should be read as. A GET request can also carry a token, and a POST
 * request carries the object to send. A response keeps both the parsed object and the raw response
 * string, and a failure response adds an error message. Apart from Token, every value is fixed at
 * construction.
 */
using System;

namespace BrivoVik.Core.Definitions.Communication
{
    public class HttpGetRequestInfo : BaseHttpRequest
    {
        public HttpGetRequestInfo(string apiPath, Type successResponseType, Type failureResponseType) : base(apiPath, successResponseType, failureResponseType) { }
        /// <summary>
        /// Only this constructor sets Token; the three-argument form leaves it null.
        /// </summary>
        public HttpGetRequestInfo(string apiPath, Type successResponseType, Type failureResponseType, string token) : base(apiPath, successResponseType, failureResponseType)
        {
            this.Token = token;
        }

        public string Token { get; set; }
    }

    public class HttpPostRequestInfo : BaseHttpRequest
    {
        public HttpPostRequestInfo(object postObject, string apiPath, Type successResponseType, Type failureResponseType) : base(apiPath, successResponseType, failureResponseType)
        {
            this.PostObject = postObject;
        }

        /// <summary>
        /// Read-only, and the body object is kept by reference rather than serialized here.
        /// </summary>
        public object PostObject { get; }
    }

    public class BaseHttpRequest
    {
        public BaseHttpRequest(string apiPath, Type successResponseType, Type failureResponseType)
        {
            this.ApiPath = apiPath;
            this.SuccessResponseType = successResponseType;
            this.FailureResponseType = failureResponseType;
        }

        public string ApiPath { get; }
        public Type SuccessResponseType { get; }
        public Type FailureResponseType { get; }
    }

    public class HttpSuccessResponse : BaseHttpResponse
    {
        public HttpSuccessResponse(Object responseObject, string responseString) : base(responseObject, responseString) { }
    }

    public class HttpFailureResponse : BaseHttpResponse
    {
        /// <summary>
        /// Set only by the constructor, alongside the parsed object and raw text that the base
        /// class keeps.
        /// </summary>
        public string ErrorMessage { get; }
        public HttpFailureResponse(string errorMessage, Object responseObject, string responseString) : base(responseObject, responseString)
        {
            this.ErrorMessage = errorMessage;
        }
    }

    public class BaseHttpResponse
    {
        public BaseHttpResponse(Object responseObject, string responseString)
        {
            this.ResponseObject = responseObject;
            this.ResponseString = responseString;
        }

        public Object ResponseObject { get; }
        public string ResponseString { get; }
    }
}
