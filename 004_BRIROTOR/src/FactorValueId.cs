using System.ComponentModel;

namespace BRIROTOR
{
    /// <summary>
    /// Factor ids the program names, each with the factor's name as its description. A unit label's
    /// Tag holds the description, which EnumUtils.GetValueFromDescription turns back into the id.
    /// </summary>
    public enum FactorValueId : long
    {
        [Description("Aflatoxin")]
        Aflatoxin = 10,
        [Description("Dockage")]
        Dockage = 150,
        [Description("Falling Number")]
        FallingNumber = 209,
        [Description("Gluten")]
        Gluten = 240,
        [Description("IDK")]
        IDK = 255,
        [Description("Wheat")]
        Wheat = 289,
        [Description("Odor")]
        Odor = 348,
        [Description("Plump")]
        Plump = 376,
        [Description("StarLink")]
        StarLink = 519,
        [Description("Stones")]
        Stones = 521,
        [Description("Oats")]
        Oats = 562
    }
}
