/*
 * Saves an inspection with its related entities through ModelContext into a fresh SQLite file in a
 * per-test temporary folder, then reads it back in a second context. It also checks that an entity
 * set stripped from the model fails only when its property is read. The constructor must run
 * before any context is built. It hooks the schema lookup, pins the culture and points
 * DataDirectory at the folder, where the connection string finds its database file. Dispose
 * releases pooled connections before it deletes that folder.
 */
using System;
using System.Data.SQLite;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using POCO_Entities;
using Xunit;

namespace ModelContextTests
{
    public class ModelContextTests : IDisposable
    {
        private readonly string dir = Path.Combine(Path.GetTempPath(), "ModelContextTests-" + Guid.NewGuid().ToString("N"));

        public ModelContextTests()
        {
            // Hook must run before the first context loads its metadata; the hooked flag keeps
            // repeated calls from later test instances from adding a second handler.
            SchemaResources.Hook();
            // The tests read dates and numbers back from the database: pin the culture.
            CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
            Directory.CreateDirectory(dir);
            // App.config's connection string names |DataDirectory|ModelContext.db.
            AppDomain.CurrentDomain.SetData("DataDirectory", dir + Path.DirectorySeparatorChar);
        }

        public void Dispose()
        {
            // Pooled SQLite connections can keep the database file open, so they are cleared
            // first; an IOException from the deletion is ignored so cleanup never fails the test.
            SQLiteConnection.ClearAllPools();
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        private static string Resource(string name)
        {
            // A resource name not in the assembly gives a null stream, which StreamReader rejects
            // with ArgumentNullException.
            using (var reader = new StreamReader(typeof(ModelContext).Assembly.GetManifestResourceStream(name)))
                return reader.ReadToEnd();
        }

        [Fact]
        public void NamedConnection_SavesAndReadsBackInspectionWithFactorDataAndCustomer()
        {
            int inspectionId;
            using (var ctx = new ModelContext())
            {
                // The new database file has no tables, so the embedded SQL script builds the
                // schema before anything is saved.
                ctx.ExecuteStoreCommand(Resource("ModelContext.sql"));
                // One company object is shared by the customer, service point and company config,
                // and one config fills both CustomerConfig and CustomerConfigLocation, so each
                // should be stored once.
                var company = new InspectionCompany { FieldOffice = "North Elevator" };
                var customer = new Customer { InspectionCompany = company, Contact = "Ann Lee", Balance = 12.5m };
                var config = new CustomerConfig { Customer = customer, Name = "Ann Lee Farms", Number = 7 };
                var moisture = new Factor { Name = "Moisture" };
                var inspection = new Inspection
                {
                    PanTicketNumber = "PT-100",
                    DateOfService = new DateTime(2024, 3, 5),
                    CustomerConfig = config,
                    CustomerConfigLocation = config,
                    ServicePoint = new ServicePoint { InspectionCompany = company },
                    ACCAbbreviation = new ACCAbbreviation(),
                    CertificateTypeServiceType = new CertificateTypeServiceType(),
                    InspectionType = new InspectionType(),
                    InspectionCompanyConfig = new InspectionCompanyConfig { InspectionCompany = company },
                };
                inspection.InspectionFactorDatas.Add(new InspectionFactorData { Factor = moisture, Value = 13.2, DisplayOrder = 1 });
                inspection.InspectionFactorDatas.Add(new InspectionFactorData { Factor = moisture, Value = 14.1, DisplayOrder = 2 });
                // Adding the inspection brings its whole reachable graph into the context;
                // SaveChanges inserts all of it and writes the store-generated key back to
                // InspectionId.
                ctx.Inspections.AddObject(inspection);
                ctx.SaveChanges();
                inspectionId = inspection.InspectionId;
                Assert.NotEqual(0, inspectionId);
            }

            // A second context tracks nothing yet, so every value below comes from the database
            // rather than from the objects built above.
            using (var ctx = new ModelContext())
            {
                var inspection = ctx.Inspections.Single(i => i.PanTicketNumber == "PT-100");
                Assert.Equal(inspectionId, inspection.InspectionId);
                Assert.Equal(new DateTime(2024, 3, 5), inspection.DateOfService);
                // Navigation properties below are loaded lazily, each on first touch.
                Assert.Equal(new[] { 13.2, 14.1 }, inspection.InspectionFactorDatas.OrderBy(d => d.DisplayOrder).Select(d => d.Value));
                Assert.All(inspection.InspectionFactorDatas, d => Assert.Equal("Moisture", d.Factor.Name));
                var customer = inspection.CustomerConfig.Customer;
                Assert.Equal("Ann Lee", customer.Contact);
                Assert.Equal(12.5m, customer.Balance);
                // Assert.Same rather than Assert.Equal: the context hands out one object per key,
                // so this holds only if a single config row backs both references.
                Assert.Same(inspection.CustomerConfig, inspection.CustomerConfigLocation);
                Assert.Same(customer, ctx.Customers.Single(c => c.Contact == "Ann Lee"));
                Assert.Equal("North Elevator", customer.InspectionCompany.FieldOffice);
            }
        }

        [Fact]
        public void SetMissingFromModel_FailsOnFirstReadOfItsProperty_NotAtConstruction()
        {
            // Matches a whole EntitySet or EntitySetMapping line named News, newline included, so
            // News is removed from the conceptual model, the store model and the mapping alike.
            var dropNews = new Regex("<EntitySet(Mapping)? Name=\"News\"[^\n]*\n");
            foreach (var part in new[] { "csdl", "ssdl", "msl" })
                File.WriteAllText(Path.Combine(dir, "ModelContext." + part), dropNews.Replace(Resource("ModelContext." + part), ""));
            // The three loose files, joined with '|', replace the embedded metadata that the named
            // connection would use.
            var metadata = string.Join("|", new[] { "csdl", "ssdl", "msl" }.Select(part => Path.Combine(dir, "ModelContext." + part)));
            using (var ctx = new ModelContext("metadata=" + metadata + ";provider=System.Data.SQLite.Linq;provider connection string='Data Source=" + Path.Combine(dir, "ModelContext.db") + "'"))
            {
                Assert.NotNull(ctx.Inspections);
                var ex = Assert.Throws<InvalidOperationException>(() => ctx.News);
                Assert.Contains("ModelContext.News", ex.Message);
            }
        }
    }
}
