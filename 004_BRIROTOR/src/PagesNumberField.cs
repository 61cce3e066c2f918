/*
 * Defines a Telerik code-based field registered under the NUMPAGES type name. Its result text is
 * "Page " followed by a page number read from the document layout.
 */
using Telerik.Windows.Documents.Model;
using Telerik.Windows.Documents.DocumentStructure;
using Telerik.Windows.Documents;
using Telerik.Windows.Documents.Layout;

namespace BRIROTOR
{
   public class PagesNumberField : CodeBasedField
   {
      public static readonly string FieldType = "NUMPAGES";

	 /// <summary>
	 /// Runs once, before the first instance or static member use. It maps the NUMPAGES name to a
	 /// factory that builds new instances.
	 /// </summary>
	 static PagesNumberField()
      {
         CodeBasedFieldFactory.RegisterFieldType(PagesNumberField.FieldType, () => { return new PagesNumberField(); });
      }

      public override string FieldTypeName
      {
         get { return FieldType; }
      }

      protected override DocumentFragment GetResultFragment()
      {
         int curPage = 0;

	// Without a Document the number stays 0, giving "Page 0". Otherwise it is the section box's
	// PageNumber, so 3 gives "Page 3".
	if (this.Document != null)
        {
         DocumentPosition dp = new DocumentPosition(this.Document);
         SectionLayoutBox slb = dp.GetCurrentSectionBox();
         curPage = slb.PageNumber;
         DocumentStructureCollection.GetChildrenCount(this.Document.DocumentLayoutBox);
      }

	 string pageNumberAsString = "Page " + curPage;

	 return CreateFragmentFromText(pageNumberAsString);
      }

      public override Field CreateInstance()
      {
         return new PagesNumberField();
      }
   }
}
