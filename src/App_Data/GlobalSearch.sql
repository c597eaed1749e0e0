-- GlobalSearch: its three tables, the sample module settings and two small sample modules.
-- The SQL Server stand-in in stubs/ runs this script at start.
CREATE TABLE tblMainLookup (
    LookupCat NVARCHAR(100) NOT NULL,
    LookupKey NVARCHAR(100) NOT NULL,
    Description NVARCHAR(1000) NULL,
    DispOrder INT NULL
);
CREATE TABLE tblGlobalSearch (
    SearchID INT IDENTITY(1,1) PRIMARY KEY,
    SearchString NVARCHAR(4000) NULL,
    SearchOn DATETIME NOT NULL DEFAULT GETDATE()
);
CREATE TABLE tblGlobalSearchResult (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    SearchID INT NOT NULL,
    Key1 NVARCHAR(100) NULL,
    Key2 NVARCHAR(100) NULL,
    Key3 NVARCHAR(100) NULL,
    PercentMatch FLOAT NULL,
    ModName NVARCHAR(100) NULL,
    Title NVARCHAR(1000) NULL,
    Description NVARCHAR(4000) NULL,
    Link NVARCHAR(1000) NULL,
    JS NVARCHAR(1000) NULL,
    OLLit NVARCHAR(1000) NULL,
    ILLit NVARCHAR(1000) NULL,
    IRLit NVARCHAR(1000) NULL,
    ORLit NVARCHAR(1000) NULL
);

-- Patterns for GenerateSearchString: "and" and "or" are dropped too, and so are % and _.
INSERT INTO tblMainLookup VALUES (N'AppSettings', N'STREXCLUDELIST', N'\s[^ ]\s|\s(is|are|was|were|the|of|to|from|where|what|when|why|how|this|these|that|those|and|or)\s', 0);
INSERT INTO tblMainLookup VALUES (N'AppSettings', N'STREXCLUDECHAR', N'[^a-zA-Z0-9'':\/\\#$&"@+\- .]', 0);

-- The modules: LookupKey is the module's name, Description its text in the list.
INSERT INTO tblMainLookup VALUES (N'Module', N'Products', N'Products', 1);
INSERT INTO tblMainLookup VALUES (N'Module', N'Documents', N'Documents', 2);
INSERT INTO tblMainLookup VALUES (N'ModuleBR', N'Products', N'Products', 1);

-- Each module's settings, read by DoSearch; their values are SQL expressions.
INSERT INTO tblMainLookup VALUES (N'Products', N'Key1', N'ProductID', 0);
INSERT INTO tblMainLookup VALUES (N'Products', N'View', N'tblProducts', 0);
INSERT INTO tblMainLookup VALUES (N'Products', N'Title', N'ProductName', 0);
INSERT INTO tblMainLookup VALUES (N'Products', N'Desc', N'ProductInfo', 0);
INSERT INTO tblMainLookup VALUES (N'Products', N'Link', N'N''Product.aspx?id='' + CAST(ProductID AS NVARCHAR(10))', 0);
INSERT INTO tblMainLookup VALUES (N'Products', N'TblLookup', N'tblMainLookup', 0);
INSERT INTO tblMainLookup VALUES (N'Products', N'SearchCat', N'ProductFields', 0);

INSERT INTO tblMainLookup VALUES (N'Documents', N'Key1', N'DocID', 0);
INSERT INTO tblMainLookup VALUES (N'Documents', N'View', N'tblDocuments', 0);
INSERT INTO tblMainLookup VALUES (N'Documents', N'Title', N'DocTitle', 0);
INSERT INTO tblMainLookup VALUES (N'Documents', N'Desc', N'DocText', 0);
INSERT INTO tblMainLookup VALUES (N'Documents', N'Link', N'N''Document.aspx?id='' + CAST(DocID AS NVARCHAR(10))', 0);
INSERT INTO tblMainLookup VALUES (N'Documents', N'OLLit', N'N''[Document] ''', 0);
INSERT INTO tblMainLookup VALUES (N'Documents', N'TblLookup', N'tblMainLookup', 0);
INSERT INTO tblMainLookup VALUES (N'Documents', N'SearchCat', N'DocumentFields', 0);
-- Only the documents that the signed-in login may see: {{RS}} limits Target to that login.
INSERT INTO tblMainLookup VALUES (N'Documents', N'TblSec', N'tblDocumentAccess', 0);
INSERT INTO tblMainLookup VALUES (N'Documents', N'FKey1', N'tblSec.DocID', 0);
INSERT INTO tblMainLookup VALUES (N'Documents', N'TblSecOn', N'{{RS}}', 0);

-- The fields searched: LookupKey n|Label, Description Table|Column, DispOrder the field's points.
INSERT INTO tblMainLookup VALUES (N'ProductFields', N'1|Name', N'tblProducts|ProductName', 60);
INSERT INTO tblMainLookup VALUES (N'ProductFields', N'2|Details', N'tblProducts|ProductInfo', 40);
INSERT INTO tblMainLookup VALUES (N'DocumentFields', N'1|Title', N'tblDocuments|DocTitle', 50);
INSERT INTO tblMainLookup VALUES (N'DocumentFields', N'2|Text', N'tblDocuments|DocText', 50);

-- The sample data.
CREATE TABLE tblProducts (
    ProductID INT PRIMARY KEY,
    ProductName NVARCHAR(100) NOT NULL,
    ProductInfo NVARCHAR(1000) NULL
);
INSERT INTO tblProducts VALUES (1, N'Oak Dining Table', N'Solid oak table that seats six.');
INSERT INTO tblProducts VALUES (2, N'Red Bookshelf', N'Five shelves of oak.');
INSERT INTO tblProducts VALUES (3, N'Pine Bookshelf', N'Light pine shelves for a small room.');
INSERT INTO tblProducts VALUES (4, N'Red Office Chair', N'Office chair with red fabric.');
INSERT INTO tblProducts VALUES (5, N'Oak Office Desk', N'Desk with two drawers.');
INSERT INTO tblProducts VALUES (6, N'Blue Armchair', N'Soft armchair in blue velvet.');
INSERT INTO tblProducts VALUES (7, N'Oak Coffee Table', N'Low oak table with a glass top.');
INSERT INTO tblProducts VALUES (8, N'Queen Bed Frame', N'Bed frame in white oak.');
INSERT INTO tblProducts VALUES (9, N'Red Sofa', N'Three-seat sofa in red leather.');
INSERT INTO tblProducts VALUES (10, N'Oak Wardrobe', N'Tall oak wardrobe with a mirror.');

CREATE TABLE tblDocuments (
    DocID INT PRIMARY KEY,
    DocTitle NVARCHAR(100) NOT NULL,
    DocText NVARCHAR(1000) NULL
);
INSERT INTO tblDocuments VALUES (1, N'Oak care guide', N'How to oil an oak table.');
INSERT INTO tblDocuments VALUES (2, N'Delivery terms', N'Delivery within five days.');
INSERT INTO tblDocuments VALUES (3, N'Supplier prices', N'Oak and pine prices for buyers.');
INSERT INTO tblDocuments VALUES (4, N'Returns policy', N'Return a chair or table within 30 days.');

CREATE TABLE tblDocumentAccess (
    DocID INT NOT NULL,
    Target NVARCHAR(100) NOT NULL
);
INSERT INTO tblDocumentAccess VALUES (1, N'guest');
INSERT INTO tblDocumentAccess VALUES (2, N'guest');
INSERT INTO tblDocumentAccess VALUES (3, N'admin');
INSERT INTO tblDocumentAccess VALUES (4, N'guest');

-- For GSSearch.Search, which needs every searched table to expose the result's key column.
CREATE VIEW vwProductSearch AS SELECT ProductID AS Key1, ProductName, ProductInfo FROM tblProducts;
INSERT INTO tblMainLookup VALUES (N'ProductSearchFields', N'1|Name', N'vwProductSearch|ProductName', 60);
INSERT INTO tblMainLookup VALUES (N'ProductSearchFields', N'2|Details', N'vwProductSearch|ProductInfo', 40);
