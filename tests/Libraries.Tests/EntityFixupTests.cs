/*
 * Checks that the entity classes keep both ends of a relationship in step. Setting a child's
 * owner, adding to, removing from or clearing an owner's collection, and changing a foreign key
 * each update the other side. It also checks what Clone on an inspection and on an invoice copies,
 * shares, clones or leaves out. Each test builds its entities in memory and asserts on them
 * directly.
 */
using System.Linq;
using POCO_Entities;
using Xunit;

public class EntityFixupTests
{
    [Fact]
    public void ChildAndOwnerStayInStepFromEitherSide()
    {
        var a = new Inspection { InspectionId = 1 };
        var b = new Inspection { InspectionId = 2 };
        var ifd = new InspectionFactorData();

        ifd.Inspection = a;
        Assert.Contains(ifd, a.InspectionFactorDatas);
        Assert.Equal(1, ifd.InspectionId);

        // Adding to b's collection moves the child: it leaves a's collection, and its navigation
        // and key now point at b.
        b.InspectionFactorDatas.Add(ifd);
        Assert.Empty(a.InspectionFactorDatas);
        Assert.Same(b, ifd.Inspection);
        Assert.Equal(2, ifd.InspectionId);

        // Removing clears only the navigation, while the key keeps its last value, 2.
        b.InspectionFactorDatas.Remove(ifd);
        Assert.Null(ifd.Inspection);
        Assert.Equal(2, ifd.InspectionId);
    }

    [Fact]
    public void FixupCollectionDropsDuplicatesAndClearDetachesEachChild()
    {
        var insp = new Inspection();
        var x = new InspectionFactorData();
        var y = new InspectionFactorData();

        insp.InspectionFactorDatas.Add(x);
        // The second Add of the same child is ignored, so x and y give a count of 2.
        insp.InspectionFactorDatas.Add(x);
        insp.InspectionFactorDatas.Add(y);
        Assert.Equal(2, insp.InspectionFactorDatas.Count);

        // Clear must detach every child, not just empty the list, so both navigations end up null.
        insp.InspectionFactorDatas.Clear();
        Assert.Null(x.Inspection);
        Assert.Null(y.Inspection);
    }

    [Fact]
    public void AChangedKeyDropsItsNavigationAndAClearedNavigationClearsTheKey()
    {
        var dns = new Subclass { SubclassId = 30 };
        var acc = new ACCAbbreviation { Subclass = dns };
        Assert.Equal(30, acc.SubclassId);
        Assert.Contains(acc, dns.ACCAbbreviations);

        // Assigning the key it already has keeps the navigation. Only a different value, 31, drops
        // it and takes the child out of the old owner's collection.
        acc.SubclassId = 30;
        Assert.Same(dns, acc.Subclass);

        acc.SubclassId = 31;
        Assert.Null(acc.Subclass);
        Assert.Equal(31, acc.SubclassId);
        Assert.DoesNotContain(acc, dns.ACCAbbreviations);

        acc.Subclass = dns;
        // Clearing the navigation sets the nullable SubclassId to null rather than leaving it at
        // 30.
        acc.Subclass = null;
        Assert.Null(acc.SubclassId);
    }

    [Fact]
    public void InspectionCloneCopiesValuesSharesReferencesAndClonesChildren()
    {
        var acc = new ACCAbbreviation { ACCAbbreviationId = 2 };
        var factor = new Factor { FactorId = 3 };
        var src = new Inspection { InspectionId = 5, PanTicketNumber = "T1", GrainGrade = "2", Quantity = 2, BoolComposite = true, ACCAbbreviation = acc };
        src.InspectionFactorDatas.Add(new InspectionFactorData { Factor = factor, Value = 14.2, DisplayValue = "14.2" });
        src.InspectionRemarksSpecialGrades.Add(new InspectionRemarksSpecialGrades { Remarks = "Tough" });
        var invoice = new Invoice { InvoiceId = 8 };
        src.Invoices.Add(invoice);

        var copy = src.Clone();

        // The expected literals carry each property's type, such as 2L for the long key, because
        // boxed values of different numeric types are not equal.
        Assert.Equal(new object[] { 5, "T1", "2", 2, true, 2L }, new object[] { copy.InspectionId, copy.PanTicketNumber, copy.GrainGrade,
            copy.Quantity, copy.BoolComposite, copy.ACCAbbreviationId });
        Assert.Same(acc, copy.ACCAbbreviation);
        // The copy shares the same abbreviation object and joins its Inspections list after the
        // source.
        Assert.Equal(new[] { src, copy }, acc.Inspections);
        Assert.NotSame(src.Invoices, copy.Invoices);
        Assert.Equal(new[] { invoice }, copy.Invoices);
        // Invoices is a new collection holding the same invoice, whose owner stays the source.
        Assert.Same(src, invoice.Inspection);

        var ifd = Assert.Single(copy.InspectionFactorDatas);
        Assert.NotSame(src.InspectionFactorDatas[0], ifd);
        Assert.Same(copy, ifd.Inspection);
        Assert.Same(factor, ifd.Factor);
        Assert.Equal(14.2, ifd.Value);
        // The cloned child shares the Factor, so the factor's list now holds both the original
        // child and its clone.
        Assert.Equal(2, factor.InspectionFactorDatas.Count);

        var remark = Assert.Single(copy.InspectionRemarksSpecialGrades);
        Assert.NotSame(src.InspectionRemarksSpecialGrades[0], remark);
        Assert.Equal("Tough", remark.Remarks);
        Assert.Same(copy, remark.Inspection);
        Assert.Single(src.InspectionFactorDatas);
    }

    [Fact]
    public void InvoiceCloneKeepsTheIdsButNotTheInspectionOrTaxTotal()
    {
        var insp = new Inspection { InspectionId = 5 };
        var invoice = new Invoice { InvoiceId = 8, CustomerId = 9, InvoiceTotal = 50m, SalesTaxTotal = 2m, Inspection = insp };
        invoice.InvoiceLineItems.Add(new InvoiceLineItem { Name = "A" });

        var copy = invoice.Clone();

        Assert.Equal(new object[] { 8L, 5, 9, 50m }, new object[] { copy.InvoiceId, copy.InspectionId, copy.CustomerId, copy.InvoiceTotal });
        Assert.Null(copy.Inspection);
        Assert.Equal(0m, copy.SalesTaxTotal);
        // Adding after the clone shows that the line item lists are separate: the original gains B
        // and owns it, while the copy keeps only A.
        var added = new InvoiceLineItem { Name = "B" };
        invoice.InvoiceLineItems.Add(added);
        Assert.Equal(new[] { "A", "B" }, invoice.InvoiceLineItems.Select(i => i.Name));
        Assert.Same(invoice, added.Invoice);
        Assert.Equal(new[] { "A" }, copy.InvoiceLineItems.Select(i => i.Name));
    }
}
