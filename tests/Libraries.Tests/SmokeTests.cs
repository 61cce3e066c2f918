using POCO_Entities;
using Xunit;

public class SmokeTests
{
    [Fact]
    public void Builds() { Assert.NotNull(new Inspection()); }
}
