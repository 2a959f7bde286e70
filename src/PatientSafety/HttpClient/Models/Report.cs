/*
 * Report record returned by the HTTP API, with the referring and interpreting ids and start and
 * end times. PostReports deserializes a single response body into it.
 */
using System;

namespace PatientSafety.HttpClient.Models
{
    public class Report : IId
    {
        public int? id { get; set; }

        public string guid;
        public int? referringId;
        public int? interpretingId;
        public DateTime? startTime;
        public DateTime? endTime;
        public string type;
        public string data;
        public string comments;
        public string uploadedBy;
        public bool? interp;
        public string interpretation;
        public bool? valid;
        public string edf;
        public string pdf;
    }
}
