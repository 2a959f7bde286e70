/*
 * Outer JSON object; HandleError reads error.message from it to build the exception message.
 */
namespace PatientSafety.HttpClient.Models
{
    public class ErrorWrapper
    {
        public Error error;
    }
}
