/*
 * Holds the single message string of a JSON body shaped as an object with one message field.
 */
namespace PatientSafety.HttpClient.Models
{
    public class MessageWrapper
    {
        public string message;
    }
}
