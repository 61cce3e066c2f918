/*
 * Holds a first and last name as two plain auto-properties with no validation.
 */
using System.Data.Objects.DataClasses;

namespace POCO_Entities
{
    public class Name
    {
        public string First
        {
            get;
            set;
        }

        public string Last
        {
            get;
            set;
        }
    }
}
