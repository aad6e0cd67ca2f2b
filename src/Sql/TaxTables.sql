-- The tables that clTaxCodes reads. Valid on SQL Server and on SQLite.
CREATE TABLE tblTaxCodes (
    strTaxCode NVARCHAR(10) NOT NULL PRIMARY KEY,
    strDescription NVARCHAR(50) NOT NULL,
    intAllowedJournals INT NOT NULL -- PL_TaxCodeJournalAllowedIn: 0 all, 1 sales, 2 purchases
);

CREATE TABLE tblTaxDef (
    strTaxName NVARCHAR(20) NOT NULL PRIMARY KEY,
    intPurchAcct INT NOT NULL,
    intSalesAcct INT NOT NULL
);

CREATE TABLE tblTaxCodeExt (
    strTaxCode NVARCHAR(10) NOT NULL,
    strTaxName NVARCHAR(20) NOT NULL,
    intStatus INT NOT NULL, -- PL_TaxStatus: 0 taxable, 1 non-taxable, 2 exempt
    decRate DECIMAL(9, 4) NOT NULL, -- a percentage: 5 means 5%
    bitIncluded BIT NOT NULL,
    bitRefundable BIT NOT NULL,
    PRIMARY KEY (strTaxCode, strTaxName)
);
