/*
 * Shapes the request data. A query pairs one parameterized statement with the DSN name that
 * selects the database, while a non-query carries a list of statements for one DSN. Each statement
 * holds SQL text and its parameter list.
 */
using System.Collections.Generic;
using EvveLioNowClientWebService.EntityLayer;

namespace EvveLioNowClientWebService
{
    public class WebServiceQuery
    {
        public WebServiceParameterizedSql Sql { get; set; }

        public string DsnName { get; set; }
    }

    public class WebServiceNonQuery
    {
        public List<WebServiceParameterizedSql> Sqls { get; set; }

        public string DsnName { get; set; }
    }

    public class WebServiceParameterizedSql
    {
        public string Sql { get; set; }

        public List<ParameterInformation> Parameters { get; set; }
    }
}
