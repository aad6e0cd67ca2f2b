-- Sample tax codes for the example, to run after src/Sql/TaxTables.sql.
INSERT INTO tblTaxDef (strTaxName, intPurchAcct, intSalesAcct) VALUES
    ('GST', 2310, 2300), ('PST', 2410, 2400), ('EXPORT', 2510, 2500);

INSERT INTO tblTaxCodes (strTaxCode, strDescription, intAllowedJournals) VALUES
    ('G', 'GST 5%', 0),
    ('GP', 'GST 5% and PST 7.5%', 1),
    ('GPI', 'GST 5% and PST 7.5% included', 0),
    ('E', 'Exports, not taxable', 0);

INSERT INTO tblTaxCodeExt (strTaxCode, strTaxName, intStatus, decRate, bitIncluded, bitRefundable) VALUES
    ('G', 'GST', 0, 5, 0, 1),
    ('GP', 'GST', 0, 5, 0, 1),
    ('GP', 'PST', 0, 7.5, 0, 0),
    ('GPI', 'GST', 0, 5, 1, 1),
    ('GPI', 'PST', 0, 7.5, 1, 0),
    ('E', 'EXPORT', 1, 0, 0, 0);
