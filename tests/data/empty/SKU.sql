-- An SKU database with no records.
CREATE TABLE SKU2 (SKU_INDEX TEXT, SKU_Record BLOB, ID_INDEX INTEGER);
