/*
 * Holds a consignee together with a flag saying whether it may be edited.
 */
using System;
using POCO_Entities;

namespace BRIROTOR
{
    public class ConsigneeMaintenanceData
    {
        public Boolean isEditable { get; set; }
        public Consignee consignee { get; set; }
        public ConsigneeMaintenanceData()
        {

        }
    }
}
