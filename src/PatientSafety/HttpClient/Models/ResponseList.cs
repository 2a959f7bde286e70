/*
 * One page of list results: the rows, plus the count, limit and offset that paging reads.
 */
using System.Collections.Generic;

namespace PatientSafety.HttpClient.Models
{
    public class ResponseList<T>
    {
        public int? count;
        public int? limit;
        public int? offset;
        public List<T> rows;
    }
}
