/*
 * Bundles a Statement and its CustomerConfig with an inspection id, session id and panticketText;
 * the constructor sets only the first two, leaving the rest at defaults.
 */
using System;
using POCO_Entities;

namespace BRIROTOR
{
    public class PrintStatementData
    {
        public Statement statement { get; set; }
        public CustomerConfig customerConfig { get; set; }
        public Int64 inspectionId { get; set; }
        public Int64 activeSessionId { get; set; }
        public String panticketText { get; set; }

        public PrintStatementData(Statement s, CustomerConfig config)
        {
            statement = s;
            customerConfig = config;
        }

    }
}
