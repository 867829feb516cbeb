-- Stand-in for the site's SQL Server: the catalog of sites, as the program reads it.
CREATE TABLE Sites (SiteID INTEGER PRIMARY KEY AUTOINCREMENT, Name nvarchar(50), Code nvarchar(20), IsActive bit);
