/*
 * Holds a query's returned rows together with an ExceptionModel for errors.
 */
namespace EvveLioNowClientWebService.EntityLayer
{
    using System.Data;

    public class QueryResults
    {
        public DataTable DataTable { get; set; }

        public ExceptionModel Error { get; set; }
    }
}
