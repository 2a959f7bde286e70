/*
 * Error detail read from a JSON error body: the message, its source and the stack lines.
 */
using System.Collections.Generic;

namespace PatientSafety.HttpClient.Models
{
    public class Error
    {
        public List<string> stack;
        public string message;
        public string source;
    }
}
