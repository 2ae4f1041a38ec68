-- The protocol database that LogWrite writes. The OleDb stand-in creates protokoll.mdb from this
-- script when it is missing.
CREATE TABLE TBL_AUSWERTUNG (ID INTEGER PRIMARY KEY AUTOINCREMENT, Datum TEXT, Aktion TEXT, Checkprotocol TEXT);
