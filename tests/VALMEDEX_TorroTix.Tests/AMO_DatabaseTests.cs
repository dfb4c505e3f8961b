/*
 * Checks the database wrappers against the server named localhost. Each test builds an
 * AMO_Database through the Database helper, which connects an AMO_Server and then binds the
 * wrapper to one database ID. That database is then handed to the smaller wrappers for accounts,
 * data sources, dimensions, views and permissions. The assertions pin down the keys and names each
 * list returns and what the Has checks report. They also cover a database or object ID that is not
 * found: lists come back null, checks come back false, and a wrapper keeps the object it found
 * before.
 */
using System.Linq;
using VALMEDEX;
using Xunit;

namespace VALMEDEX.Tests
{
    public class AMO_DatabaseTests
    {
        /// <summary>
        /// Connects first and binds the database second, since SetAMODatabase is handed the
        /// connected server. AMOConnection throws on a server it cannot reach, so a failed
        /// connection fails the test here rather than later.
        /// </summary>
        private static AMO_Database Database(string id)
        {
            AMO_Server server = new AMO_Server();
            server.AMOConnection("localhost");
            AMO_Database database = new AMO_Database();
            database.SetAMODatabase(server, id);
            return database;
        }

        [Fact]
        public void ListsEachKindOfObjectOfADatabase()
        {
            AMO_Database sales = Database("Sales");

            // Sales holds every kind of object except assemblies, so one database covers nearly
            // every list method; assemblies are checked on Inventory_1 at the end instead.
            Assert.True(sales.HasAccounts() && sales.HasCubes() && sales.HasDatabasePermissions() && sales.HasDataSources() && sales.HasDataSourceViews()
                && sales.HasDimensions() && sales.HasMiningStructures() && sales.HasRoles() && sales.HasTranslations());
            Assert.False(sales.HasAssemblies());
            // Account keys join the owning database, Sales, with the account type through a
            // backslash, and the assertion expects them in the order given.
            Assert.Equal(new[] { @"Sales\Customer", @"Sales\Revenue" }, sales.Accounts().Keys);
            Assert.Equal(new[] { "Sales" }, sales.Cubes().Values.Select(k => k.Name));
            Assert.Equal(new[] { "DatabasePermission" }, sales.DatabasePermissions().Values.Select(k => k.Name));
            // The listed names carry a space, Sales DW, while lookups elsewhere in these tests go
            // by the ID SalesDW.
            Assert.Equal(new[] { "Sales DW", "Staging" }, sales.DataSources().Values.Select(k => k.Name));
            Assert.Equal(new[] { "Sales DW View" }, sales.DataSourceviews().Values.Select(k => k.Name));
            Assert.Equal(new[] { "Customer", "Date" }, sales.DatabaseDimensions().Values.Select(k => k.Name));
            Assert.Equal(new[] { "Customer Mining" }, sales.DatabaseMiningStructures().Values.Select(k => k.Name));
            Assert.Equal(new[] { "Readers" }, sales.Roles().Values.Select(k => k.Name));
            Assert.Equal(new[] { "Verkauf", "Ventes" }, sales.DatabaseTranslations().Values.Select(k => k.Name));
            // Inventory_1 is the ID of the database named Inventory, and the helper binds by that
            // ID.
            Assert.Equal(new[] { "StockFunctions" }, Database("Inventory_1").Assemblies().Values.Select(k => k.Name));
        }

        [Fact]
        public void AnUnknownDatabaseHasNothingAndListsNull()
        {
            // No database has this ID, so the wrapper binds nothing: amodatabase() is null, and
            // lists come back null rather than empty.
            AMO_Database none = Database("Nowhere");

            Assert.Null(none.amodatabase());
            Assert.False(none.HasCubes());
            Assert.Null(none.Cubes());

            // The wrappers leave their object unset instead of failing on the missing database.
            AMO_Database_Dimension dimension = new AMO_Database_Dimension();
            // Passing the unbound database returns normally, and the dimension then reports no
            // attributes.
            dimension.SetAMODatabaseDimension(none, "Date");
            Assert.False(dimension.HasAttributes());
        }

        [Fact]
        public void AnAccountListsItsAliases()
        {
            AMO_Database_Accounts account = new AMO_Database_Accounts();
            // Binds the account whose type is Customer on Sales; the same call is repeated below
            // with a database that binds nothing.
            account.SetAMODatabaseAccount(Database("Sales"), "Customer");

            Assert.True(account.HasAliases());
            // Alias keys are prefixed with the account type, for example Customer\Buyer.
            Assert.Equal(new[] { @"Customer\Buyer", @"Customer\Client" }, account.Aliases().Keys);

            // A database that was not found keeps the account found before.
            account.SetAMODatabaseAccount(Database("Nowhere"), "Customer");
            Assert.Equal("Customer", account.amodbaccount().AccountType);
        }

        [Fact]
        public void ADataSourceListsItsPermissions()
        {
            AMO_Database sales = Database("Sales");
            AMO_Database_DataSource datasource = new AMO_Database_DataSource();
            // The lookup uses the ID SalesDW, not the name Sales DW.
            datasource.SetAMODatabaseDataSource(sales, "SalesDW");

            Assert.True(datasource.HasDataSourcePermissions());
            // The permission key is prefixed with the data source's name, Sales DW, and not with
            // its ID.
            Assert.Equal(new[] { @"Sales DW\DataSourcePermission" }, datasource.DataSourcePermissions().Keys);

            // An unknown ID keeps the data source found before.
            datasource.SetAMODatabaseDataSource(sales, "Nowhere");
            Assert.Equal("SalesDW", datasource.amodbdatasource().ID);
        }

        [Fact]
        public void ADimensionListsWhatItHolds()
        {
            AMO_Database_Dimension dimension = new AMO_Database_Dimension();
            // Binds the Date dimension of Sales; every list asserted below is read from that one
            // object.
            dimension.SetAMODatabaseDimension(Database("Sales"), "Date");

            Assert.True(dimension.HasAttributes() && dimension.HasHierarchies() && dimension.HasDimensionPermissions() && dimension.HasRelationships() && dimension.HasTranslations());
            Assert.Equal(new[] { @"Date\Month", @"Date\Year" }, dimension.DatabaseDimensionAttributes().Keys);
            Assert.Equal(new[] { "Calendar" }, dimension.DatabaseDimensionHierarchies().Values.Select(k => k.Name));
            Assert.Equal(new[] { "DimensionPermission" }, dimension.DatabaseDimensionPermissions().Values.Select(k => k.Name));
            Assert.Equal(new[] { "Date to Customer" }, dimension.DatabaseDimensionRelationships().Values.Select(k => k.Name));
            // Translation keys pair the dimension with the translation's number, while the value's
            // Name holds the translated caption, Datum.
            Assert.Equal(new[] { @"Date\1031" }, dimension.DatabaseDimensionTranslations().Keys);
            Assert.Equal(new[] { "Datum" }, dimension.DatabaseDimensionTranslations().Values.Select(k => k.Name));
        }

        [Fact]
        public void FindsADataSourceViewAndADatabasePermissionByID()
        {
            AMO_Database sales = Database("Sales");
            AMO_Database_DataSourceview view = new AMO_Database_DataSourceview();
            AMO_Database_DatabasePermission permission = new AMO_Database_DatabasePermission();

            // Both are found by ID; the view's ID, SalesDW View, differs from its name, Sales DW
            // View.
            view.SetAMODatabaseDataSourceView(sales, "SalesDW View");
            permission.SetAMODatabasePermission(sales, "DatabasePermission");

            Assert.Equal("Sales DW View", view.amodbdatasourceview().Name);
            Assert.Equal("DatabasePermission", permission.amodbdatabasepermission().Name);
        }
    }
}
