/*
 * Holds a factor's name, abbreviation and units as three public string fields.
 */
namespace BRIROTOR
{
   public class PopupFactorsData
   {
      public string Name;
      public string Abbreviation;
      public string Units;
   }
}
