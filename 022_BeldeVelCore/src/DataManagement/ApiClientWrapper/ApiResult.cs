namespace BeldeVel.DataManagement.ApiClientWrapper
{
    /// <summary>The outcome of one API call: the value on success, else the reason.</summary>
    public class ApiResult<T>
    {
        public bool Success { get; set; }
        public T ReturnValue { get; set; }
        public string Message { get; set; } = "";
    }
}
