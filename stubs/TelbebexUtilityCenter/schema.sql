-- Stand-in for the WHPro database's schema: only the tables and columns that the plug-in reads and writes.
-- The first currencies row is the base currency, which the plug-in leaves alone.
CREATE TABLE currencies (ID INTEGER PRIMARY KEY, Code TEXT NOT NULL, ExchangeRate REAL NOT NULL DEFAULT 1);
CREATE TABLE currencieshistory (ID INTEGER PRIMARY KEY, CurrencyID INTEGER NOT NULL REFERENCES currencies (ID),
    ExchangeRate REAL NOT NULL, Date TEXT NOT NULL, UserID INTEGER NOT NULL);
INSERT INTO currencies (Code) VALUES ('BGN'), ('USD'), ('EUR'), ('JPY');
